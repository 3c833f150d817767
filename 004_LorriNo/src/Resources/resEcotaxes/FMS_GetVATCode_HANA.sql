SELECT COALESCE(MAX(c."ECVatGroup"), '') FROM "OCRD" c WHERE c."CardCode" = $[@[Table].CardCode]
