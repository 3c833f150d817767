SELECT ISNULL(MAX(T0.[ECVatGroup]), '') FROM [dbo].[OCRD] T0 WHERE T0.[CardCode] = $[@[Table].CardCode]
