CREATE FUNCTION "OPT1_Ecotaxe_fnGetUnitPrice_Weight" (IN ItemCode NVARCHAR(50), IN FretNum INTEGER, IN DocDate DATE)
RETURNS TABLE ("UnitPrice" DECIMAL(19,6))
LANGUAGE SQLSCRIPT SQL SECURITY INVOKER AS
BEGIN
	RETURN SELECT CASE WHEN l."U_TypePrix" = 'Fixe' THEN l."U_MontantS" ELSE l."U_MontantS" * COALESCE(art."BWeight1", 0) END AS "UnitPrice"
	FROM "OITM" art
	INNER JOIN "@OPT1_ECOTAXEL" l ON l."Code" = CASE :FretNum WHEN 1 THEN art."U_OPT1_Ecotaxe1" WHEN 2 THEN art."U_OPT1_Ecotaxe2" WHEN 3 THEN art."U_OPT1_Ecotaxe3" END
	WHERE art."ItemCode" = :ItemCode AND COALESCE(l."U_DateDeb", :DocDate) <= :DocDate
	ORDER BY COALESCE(l."U_DateDeb", '19000101') DESC, l."LineId" DESC
	LIMIT 1;
END
