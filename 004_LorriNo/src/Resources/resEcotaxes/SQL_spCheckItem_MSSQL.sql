CREATE PROCEDURE [dbo].[OPT1_Ecotaxe_spCheckItem] (@ItemCode NVARCHAR(50), @ObjType NVARCHAR(20), @error INT OUTPUT, @error_message NVARCHAR(200) OUTPUT)
AS
BEGIN
	DECLARE @n INT = 0
	SELECT @n = COUNT(*) FROM OITM art
		INNER JOIN [@OPT1_ECOTAXE] a ON a.Code IN (art.U_OPT1_Ecotaxe1, art.U_OPT1_Ecotaxe2, art.U_OPT1_Ecotaxe3)
		INNER JOIN [@OPT1_ECOTAXE] b ON b.Code IN (art.U_OPT1_Ecotaxe1, art.U_OPT1_Ecotaxe2, art.U_OPT1_Ecotaxe3) AND b.Code > a.Code AND b.U_ExpnsCode = a.U_ExpnsCode
		WHERE art.ItemCode = @ItemCode
	IF @n > 0
	BEGIN
		SET @error = 1
		SET @error_message = N'OPT1_Ecotaxe : au moins 2 écotaxes de l''article portent sur le même fret'
	END
END
