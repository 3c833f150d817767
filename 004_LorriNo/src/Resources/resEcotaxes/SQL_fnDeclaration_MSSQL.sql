CREATE FUNCTION [dbo].[OPT1_Ecotaxe_fnDeclaration] (@Country NVARCHAR(3))
RETURNS TABLE
AS
RETURN (
	SELECT CASE WHEN @Country IN ('GP', 'MQ', 'GF', 'RE', 'YT') THEN 'FR' ELSE @Country END AS CountryDecl
)
