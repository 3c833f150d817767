CREATE FUNCTION "OPT1_Ecotaxe_fnGetExpnsCode" (IN ItemCode NVARCHAR(50), IN FretNum INTEGER, IN CountryS NVARCHAR(3), IN CountryB NVARCHAR(3), IN ObjType INTEGER)
RETURNS TABLE ("ExpnsCode" INTEGER)
LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS
BEGIN
	RETURN SELECT eco."U_ExpnsCode" AS "ExpnsCode"
	FROM "OITM" art
	INNER JOIN "@OPT1_ECOTAXE" eco ON eco."Code" = CASE :FretNum WHEN 1 THEN art."U_OPT1_Ecotaxe1" WHEN 2 THEN art."U_OPT1_Ecotaxe2" WHEN 3 THEN art."U_OPT1_Ecotaxe3" END
	INNER JOIN "OEXD" f ON f."ExpnsCode" = eco."U_ExpnsCode"
	WHERE art."ItemCode" = :ItemCode
	AND NOT (COALESCE(f."U_OPT1_EcoAddress", 'S') = 'N' AND :ObjType IN (13, 14, 15, 16, 17, 23))
	AND EXISTS (SELECT 1 FROM "@OPT1_ECOTAXEP" p WHERE p."U_FretSAP" = f."ExpnsCode" AND p."U_Pays" = CASE f."U_OPT1_EcoAddress" WHEN 'B' THEN :CountryB ELSE :CountryS END);
END
