CREATE PROCEDURE [dbo].[OPT1_Ecotaxe_spCheckDocument] (@DocEntry INT, @ObjType NVARCHAR(20), @TransType NCHAR(1), @error INT OUTPUT, @error_message NVARCHAR(200) OUTPUT)
AS
BEGIN
	DECLARE @n INT = 0
	IF @TransType IN ('A', 'U')
	BEGIN
		IF @ObjType = '23'
			SELECT @n = COUNT(*) FROM OQUT d INNER JOIN QUT2 x ON x.DocEntry = d.DocEntry WHERE d.DocEntry = @DocEntry AND d.U_OPT1_EcoExclu = 'Y' AND x.LineTotal <> 0
		ELSE IF @ObjType = '17'
			SELECT @n = COUNT(*) FROM ORDR d INNER JOIN RDR2 x ON x.DocEntry = d.DocEntry WHERE d.DocEntry = @DocEntry AND d.U_OPT1_EcoExclu = 'Y' AND x.LineTotal <> 0
		ELSE IF @ObjType = '22'
			SELECT @n = COUNT(*) FROM OPOR d INNER JOIN POR2 x ON x.DocEntry = d.DocEntry WHERE d.DocEntry = @DocEntry AND d.U_OPT1_EcoExclu = 'Y' AND x.LineTotal <> 0
		ELSE IF @ObjType = '540000006'
			SELECT @n = COUNT(*) FROM OPQT d INNER JOIN PQT2 x ON x.DocEntry = d.DocEntry WHERE d.DocEntry = @DocEntry AND d.U_OPT1_EcoExclu = 'Y' AND x.LineTotal <> 0
	END
	IF @n > 0
	BEGIN
		SET @error = 1
		SET @error_message = N'OPT1_Ecotaxe : montant de fret en ligne sur un document exclu de l''écotaxe'
	END
END
