CREATE FUNCTION "OPT1_Ecotaxe_fnGetExpnsCode_Val" (IN ItemCode NVARCHAR(50), IN FretNum INTEGER, IN DocDate DATE, IN CountryS NVARCHAR(3), IN CountryB NVARCHAR(3), IN ObjType INTEGER)
RETURNS TABLE ("ExpnsCode" INTEGER)
LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS
BEGIN
	RETURN SELECT e."ExpnsCode"
	FROM "OPT1_Ecotaxe_fnGetExpnsCode"(:ItemCode, :FretNum, :CountryS, :CountryB, :ObjType) e
	INNER JOIN "OEXD" f ON f."ExpnsCode" = e."ExpnsCode"
	WHERE (f."U_OPT1_EcoTypeCalc" = 'P' AND EXISTS (SELECT 1 FROM "OPT1_Ecotaxe_fnGetUnitPrice_Weight"(:ItemCode, :FretNum, :DocDate) w WHERE w."UnitPrice" <> 0))
	OR (f."U_OPT1_EcoTypeCalc" = 'C' AND EXISTS (SELECT 1 FROM "OPT1_Ecotaxe_fnGetUnitPrice_CapStockage"(:ItemCode, :FretNum, :DocDate) c WHERE c."UnitPrice" <> 0));
END
