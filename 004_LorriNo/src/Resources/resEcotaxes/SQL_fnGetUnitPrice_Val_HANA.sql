CREATE FUNCTION "OPT1_Ecotaxe_fnGetUnitPrice_Val" (IN ItemCode NVARCHAR(50), IN FretNum INTEGER, IN DocDate DATE, IN CountryS NVARCHAR(3), IN CountryB NVARCHAR(3), IN ObjType INTEGER)
RETURNS TABLE ("UnitPrice" DECIMAL(19,6))
LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS
BEGIN
	RETURN SELECT p."UnitPrice" FROM "OPT1_Ecotaxe_fnGetUnitPrice"(:ItemCode, :FretNum, :DocDate, :CountryS, :CountryB, :ObjType) p WHERE p."UnitPrice" <> 0;
END
