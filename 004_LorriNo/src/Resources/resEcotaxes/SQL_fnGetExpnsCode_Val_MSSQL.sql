CREATE FUNCTION [dbo].[OPT1_Ecotaxe_fnGetExpnsCode_Val] (@ItemCode NVARCHAR(50), @FretNum INT, @DocDate DATETIME, @CountryS NVARCHAR(3), @CountryB NVARCHAR(3), @ObjType INT)
RETURNS TABLE
AS
RETURN (
	SELECT e.ExpnsCode
	FROM [dbo].[OPT1_Ecotaxe_fnGetExpnsCode](@ItemCode, @FretNum, @CountryS, @CountryB, @ObjType) e
	INNER JOIN OEXD f ON f.ExpnsCode = e.ExpnsCode
	WHERE (f.U_OPT1_EcoTypeCalc = 'P' AND EXISTS (SELECT 1 FROM [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_Weight](@ItemCode, @FretNum, @DocDate) w WHERE w.UnitPrice <> 0))
	OR (f.U_OPT1_EcoTypeCalc = 'C' AND EXISTS (SELECT 1 FROM [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_CapStockage](@ItemCode, @FretNum, @DocDate) c WHERE c.UnitPrice <> 0))
)
