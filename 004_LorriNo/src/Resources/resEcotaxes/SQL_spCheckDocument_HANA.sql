CREATE PROCEDURE "OPT1_Ecotaxe_spCheckDocument" (IN DocEntry INTEGER, IN ObjType NVARCHAR(20), IN TransType NVARCHAR(1), OUT error INTEGER, OUT error_message NVARCHAR(200))
LANGUAGE SQLSCRIPT AS
BEGIN
	DECLARE n INTEGER;
	error := 0;
	error_message := '';
	n := 0;
	IF :TransType IN ('A', 'U') THEN
		IF :ObjType = '23' THEN
			SELECT COUNT(*) INTO n FROM "OQUT" d INNER JOIN "QUT2" x ON x."DocEntry" = d."DocEntry" WHERE d."DocEntry" = :DocEntry AND d."U_OPT1_EcoExclu" = 'Y' AND x."LineTotal" <> 0;
		ELSEIF :ObjType = '17' THEN
			SELECT COUNT(*) INTO n FROM "ORDR" d INNER JOIN "RDR2" x ON x."DocEntry" = d."DocEntry" WHERE d."DocEntry" = :DocEntry AND d."U_OPT1_EcoExclu" = 'Y' AND x."LineTotal" <> 0;
		ELSEIF :ObjType = '22' THEN
			SELECT COUNT(*) INTO n FROM "OPOR" d INNER JOIN "POR2" x ON x."DocEntry" = d."DocEntry" WHERE d."DocEntry" = :DocEntry AND d."U_OPT1_EcoExclu" = 'Y' AND x."LineTotal" <> 0;
		ELSEIF :ObjType = '540000006' THEN
			SELECT COUNT(*) INTO n FROM "OPQT" d INNER JOIN "PQT2" x ON x."DocEntry" = d."DocEntry" WHERE d."DocEntry" = :DocEntry AND d."U_OPT1_EcoExclu" = 'Y' AND x."LineTotal" <> 0;
		END IF;
	END IF;
	IF :n > 0 THEN
		error := 1;
		error_message := 'OPT1_Ecotaxe : montant de fret en ligne sur un document exclu de l''écotaxe';
	END IF;
END
