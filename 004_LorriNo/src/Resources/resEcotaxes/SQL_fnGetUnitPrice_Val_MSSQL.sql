CREATE FUNCTION [dbo].[OPT1_Ecotaxe_fnGetUnitPrice_Val] (@ItemCode NVARCHAR(50), @FretNum INT, @DocDate DATETIME, @CountryS NVARCHAR(3), @CountryB NVARCHAR(3), @ObjType INT)
RETURNS TABLE
AS
RETURN (
	SELECT p.UnitPrice FROM [dbo].[OPT1_Ecotaxe_fnGetUnitPrice](@ItemCode, @FretNum, @DocDate, @CountryS, @CountryB, @ObjType) p WHERE p.UnitPrice <> 0
)
