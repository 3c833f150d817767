SELECT "ExpnsName" FROM "OEXD" WHERE "ExpnsCode" = $[$18_U_E.0.NUMBER]
