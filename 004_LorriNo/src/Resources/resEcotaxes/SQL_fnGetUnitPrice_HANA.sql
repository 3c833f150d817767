CREATE FUNCTION "OPT1_Ecotaxe_fnGetUnitPrice" (IN ItemCode NVARCHAR(50), IN FretNum INTEGER, IN DocDate DATE, IN CountryS NVARCHAR(3), IN CountryB NVARCHAR(3), IN ObjType INTEGER)
RETURNS TABLE ("UnitPrice" DECIMAL(19,6))
LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS
BEGIN
	RETURN SELECT w."UnitPrice" FROM "OPT1_Ecotaxe_fnGetUnitPrice_Weight"(:ItemCode, :FretNum, :DocDate) w
	WHERE EXISTS (SELECT 1 FROM "OPT1_Ecotaxe_fnGetExpnsCode"(:ItemCode, :FretNum, :CountryS, :CountryB, :ObjType) e INNER JOIN "OEXD" f ON f."ExpnsCode" = e."ExpnsCode" WHERE f."U_OPT1_EcoTypeCalc" = 'P')
	UNION ALL
	SELECT c."UnitPrice" FROM "OPT1_Ecotaxe_fnGetUnitPrice_CapStockage"(:ItemCode, :FretNum, :DocDate) c
	WHERE EXISTS (SELECT 1 FROM "OPT1_Ecotaxe_fnGetExpnsCode"(:ItemCode, :FretNum, :CountryS, :CountryB, :ObjType) e INNER JOIN "OEXD" f ON f."ExpnsCode" = e."ExpnsCode" WHERE f."U_OPT1_EcoTypeCalc" = 'C');
END
