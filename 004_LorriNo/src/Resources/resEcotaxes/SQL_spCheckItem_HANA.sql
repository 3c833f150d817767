CREATE PROCEDURE "OPT1_Ecotaxe_spCheckItem" (IN ItemCode NVARCHAR(50), IN ObjType NVARCHAR(20), OUT error INTEGER, OUT error_message NVARCHAR(200))
LANGUAGE SQLSCRIPT AS
BEGIN
	DECLARE n INTEGER;
	error := 0;
	error_message := '';
	SELECT COUNT(*) INTO n FROM "OITM" art
		INNER JOIN "@OPT1_ECOTAXE" a ON a."Code" IN (art."U_OPT1_Ecotaxe1", art."U_OPT1_Ecotaxe2", art."U_OPT1_Ecotaxe3")
		INNER JOIN "@OPT1_ECOTAXE" b ON b."Code" IN (art."U_OPT1_Ecotaxe1", art."U_OPT1_Ecotaxe2", art."U_OPT1_Ecotaxe3") AND b."Code" > a."Code" AND b."U_ExpnsCode" = a."U_ExpnsCode"
		WHERE art."ItemCode" = :ItemCode;
	IF :n > 0 THEN
		error := 1;
		error_message := 'OPT1_Ecotaxe : au moins 2 écotaxes de l''article portent sur le même fret';
	END IF;
END
