SELECT "Code", "Name" FROM "OCRY" ORDER BY "Name"
