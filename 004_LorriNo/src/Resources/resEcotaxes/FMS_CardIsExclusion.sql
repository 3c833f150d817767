SELECT COALESCE(MAX(c."U_OPT1_EcoExclu"), 'N') FROM "OCRD" c WHERE c."CardCode" = $[$4.0.0]
