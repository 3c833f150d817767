SELECT "ExpnsCode", "ExpnsName" FROM "OEXD" ORDER BY "ExpnsName"
