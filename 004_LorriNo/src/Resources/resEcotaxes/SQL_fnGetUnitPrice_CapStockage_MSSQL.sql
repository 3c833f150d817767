CREATE FUNCTION [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_CapStockage] (@ItemCode NVARCHAR(50), @FretNum INT, @DocDate DATETIME)
RETURNS TABLE
AS
RETURN (
	SELECT TOP 1 CASE WHEN l.U_TypePrix = 'Fixe' THEN l.U_MontantS ELSE l.U_MontantS * ISNULL(art.U_OPT1_CAP_STOCKAGE, 0) END AS UnitPrice
	FROM OITM art
	INNER JOIN [@OPT1_ECOTAXEL] l ON l.Code = CASE @FretNum WHEN 1 THEN art.U_OPT1_Ecotaxe1 WHEN 2 THEN art.U_OPT1_Ecotaxe2 WHEN 3 THEN art.U_OPT1_Ecotaxe3 END
	WHERE art.ItemCode = @ItemCode AND ISNULL(l.U_DateDeb, @DocDate) <= @DocDate
	ORDER BY ISNULL(l.U_DateDeb, '19000101') DESC, l.LineId DESC
)
