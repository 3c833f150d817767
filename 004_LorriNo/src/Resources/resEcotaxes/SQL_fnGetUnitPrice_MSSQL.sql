CREATE FUNCTION [dbo].[OPT1_Ecotaxe_fnGetUnitPrice] (@ItemCode NVARCHAR(50), @FretNum INT, @DocDate DATETIME, @CountryS NVARCHAR(3), @CountryB NVARCHAR(3), @ObjType INT)
RETURNS TABLE
AS
RETURN (
	SELECT w.UnitPrice FROM [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_Weight](@ItemCode, @FretNum, @DocDate) w
	WHERE EXISTS (SELECT 1 FROM [dbo].[OPT1_Ecotaxe_fnGetExpnsCode](@ItemCode, @FretNum, @CountryS, @CountryB, @ObjType) e INNER JOIN OEXD f ON f.ExpnsCode = e.ExpnsCode WHERE f.U_OPT1_EcoTypeCalc = 'P')
	UNION ALL
	SELECT c.UnitPrice FROM [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_CapStockage](@ItemCode, @FretNum, @DocDate) c
	WHERE EXISTS (SELECT 1 FROM [dbo].[OPT1_Ecotaxe_fnGetExpnsCode](@ItemCode, @FretNum, @CountryS, @CountryB, @ObjType) e INNER JOIN OEXD f ON f.ExpnsCode = e.ExpnsCode WHERE f.U_OPT1_EcoTypeCalc = 'C')
)
