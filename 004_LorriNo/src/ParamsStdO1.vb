' Installs and reads two per-item tax settings, DEEE and SORECOP, held in SAP Business One user
' tables. Each CheckInstall function first runs SBOTools.CheckInstall on a .o1umd file next to the
' executable. It then adds its tax name as a valid value of the OEXD field OPT1_TAX, and fills its
' user table from a tab-separated csv only when that table has no rows. GetFretCode finds the
' expense code tagged with that same name. The Get...PriceForItm functions read an item's linked
' table row to give a unit price, which the Get...AmountForItm functions multiply by a quantity
' and round. DebugHelper creates and then removes a test user field on ORDR.
Imports IXVINOR_ClassLib

Partial Public Class SBOTools


    Partial Public Class ParamsStdO1

#Region "Enums"
        ''' <summary>
        ''' Member names are used as text: GetFretCode passes ToString() of a member, so DEEE
        ''' matches the OPT1_TAX valid value added by CheckInstallDEEE and SORECOP the one added by
        ''' CheckInstallSORECOP; renaming a member breaks that match.
        ''' </summary>
        Enum en_ParamStdO1Type
            DEEE
            SORECOP
        End Enum
#End Region

#Region "Function"

#Region "Install functions"

        ''' <summary>
        ''' Returns True when CheckInstall or AddValidValue report True, and True in every case once
        ''' csv rows were loaded into an empty table; any failure inside is rethrown wrapped with
        ''' the DEEE message, keeping the original as inner exception.
        ''' </summary>
        Public Shared Function CheckInstallDEEE() As Boolean
            Dim bolRet As Boolean = False
            Try
                'Check que les tables ont bien été chargées depuis le csv
                bolRet = SBOTools.CheckInstall((My.Application.Info.DirectoryPath & "\ParamsStdO1_DEEE.o1umd"), _
                                               True, False, False, False, Nothing, Nothing)

                'Ajout de code de DEEE_Type
                bolRet = bolRet Or DI.UserFields.AddValidValue("OEXD", "OPT1_TAX", "DEEE", "DEEE")


                'Init si non présent
                If CInt(SBOTools.GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_DEEE""")) = 0 Then
                    ' Loading runs only when @OPT1_DEEE has no rows, so rerunning the install does
                    ' not duplicate codes; one UserTable object is reused, and each Add inserts
                    ' the values currently set on it.
                    Dim o As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("OPT1_DEEE")

                    ' The csv needs a title line, then one tab-separated line per row with nine
                    ' columns in this order: Code, Name, Description, PallierBas, PallierHaut,
                    ' TypePrix, MontantS, Categorie, Flux.
                    Dim strContent As String = FileRead((My.Application.Info.DirectoryPath & "\ParamsStdO1_DEEE.csv"), False, True, Nothing, True)
                    Dim MyStringReader As New System.IO.StringReader(strContent)
                    Dim strLine As String = MyStringReader.ReadLine 'Skip la ligne de titre
                    strLine = MyStringReader.ReadLine
                    Dim strVals() As String = strLine.Split(vbTab)

                    ' The import stops at the first empty line or at the end of the text, where
                    ' ReadLine returns Nothing, so rows after a blank line are not loaded; a line
                    ' with fewer than nine columns makes the indexing below throw, and the Catch
                    ' wraps that error.
                    While strLine <> ""

                        o.Code = strVals(0)
                        o.Name = strVals(1)
                        o.UserFields.Fields.Item("U_Description").Value = strVals(2)
                        o.UserFields.Fields.Item("U_PallierBas").Value = strVals(3)
                        o.UserFields.Fields.Item("U_PallierHaut").Value = strVals(4)
                        o.UserFields.Fields.Item("U_TypePrix").Value = strVals(5)
                        o.UserFields.Fields.Item("U_MontantS").Value = strVals(6)
                        o.UserFields.Fields.Item("U_Categorie").Value = strVals(7)
                        o.UserFields.Fields.Item("U_Flux").Value = strVals(8)

                        ' Add returns 0 on success; on any other code the COM object is released
                        ' before throwing, and the message carries the failing csv line and the DI
                        ' API's last error text.
                        If o.Add <> 0 Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
                            Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans la table 'OPT1_DEEE' : '" & strLine & "'" & vbNewLine & "Avec le message suivant : " & SBOcomp.GetLastErrorDescription)
                        End If

                        strLine = MyStringReader.ReadLine
                        If strLine Is Nothing Then Exit While
                        strVals = strLine.Split(vbTab)

                    End While

                    ' Releases the UserTable COM reference after the last row so the DI API object
                    ' is not held until garbage collection.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(o)


                    bolRet = True
                End If
            Catch ex As Exception
                Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la DEEE via le message suivant : " & ex.Message, ex)
            End Try
            Return bolRet
        End Function


#Region "Frais"
        ''' <summary>
        ''' Récupère le code de frais pour les TAX spécifiques ZalteRen
        ''' </summary>
        ''' <param name="pType">Le type de frais</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetFretCode(pType As ParamsStdO1.en_ParamStdO1Type) As Integer
            ' Takes the first OEXD expense whose OPT1_TAX field equals the enum name, e.g.
            ' en_ParamStdO1Type.DEEE builds a filter on U_OPT1_TAX = 'DEEE'; the query has no
            ' ORDER BY, so among several matches TOP 1 picks any one.
            Return CInt(SBOTools.GetSelect("SELECT TOP 1 ""ExpnsCode"" FROM ""OEXD"" WHERE ""U_OPT1_TAX"" = '" & pType.ToString() & "'"))
        End Function
#End Region

#End Region

#Region "DEEE"
        ''' <summary>
        ''' Retourne le montant DEEE pour un article pour 1u
        ''' </summary>
        ''' <param name="pItemCode">Le code article à manipuler</param>
        ''' <returns>Le montant DEEE si trouvé</returns>
        ''' <remarks></remarks>
        Public Shared Function GetDEEEPriceForItm(pItemCode As String) As Double
            ' Unit price: a Fixe row gives U_MontantS as is (0 when null), and any other TypePrix
            ' multiplies it by the item's BWeight1, e.g. MontantS 0.02 and BWeight1 3 give 0.06.
            ' UNION ALL SELECT 0 adds a row holding 0, so the query returns a row even when no
            ' item has this code. The item code goes through StrClean before being placed in the
            ' quoted literal.
            Dim strSql As String = "SELECT" & _
                                   " CASE WHEN ""deee"".""U_TypePrix"" = 'Fixe' THEN" & _
                                   " CAST(COALESCE(""deee"".""U_MontantS"", 0) AS DECIMAL(19, 6))" & _
                                   " ELSE" & _
                                   " ""deee"".""U_MontantS"" * ""art"".""BWeight1""" & _
                                   " END " & _
                                   " FROM ""OITM"" ""art""" & _
                                   " LEFT JOIN ""@OPT1_DEEE"" ""deee"" ON ""deee"".""Code"" = ""art"".""U_OPT1_DEEE""" & _
                                   " WHERE ""art"".""ItemCode"" = '" & StrClean(pItemCode, False) & "'" & _
                                   " UNION ALL " & _
                                   "SELECT 0"
            ' On HANA the trailing SELECT 0 needs FROM DUMMY, because HANA does not accept a
            ' SELECT without a FROM clause, while SQL Server does.
            If IsB1HVersion Then
                strSql &= " FROM DUMMY"
            End If

            ' The value read by GetSelect goes through xVal to become the Double returned.
            Return xVal(SBOTools.GetSelect(strSql))
        End Function
        ''' <summary>
        ''' Retourne le montant DEEE pour un article pour la quantité passée en paramètre
        ''' </summary>
        ''' <param name="pItemCode">Le code article à manipuler</param>
        ''' <param name="pQuantity">La quantité à manipuler</param>
        ''' <returns>Le montant DEEE calculé si trouvé</returns>
        ''' <remarks></remarks>
        Public Shared Function GetDEEEAmountForItm(pItemCode As String, pQuantity As Double) As Double
            ' Multiplies the unit price by the quantity and rounds to 2 decimals with Math.Round's
            ' default to-even rule: 0.06 × 7 gives 0.42, and an exact midpoint such as 0.125
            ' becomes 0.12.
            Return Math.Round(SBOTools.ParamsStdO1.GetDEEEPriceForItm(pItemCode) * pQuantity, 2)
        End Function
#End Region
#Region "SORECOP"

        Public Shared Function CheckInstallSORECOP() As Boolean
            Dim bolRet As Boolean = False
            Try
                'Check que les tables ont bien été chargées depuis le csv
                bolRet = SBOTools.CheckInstall((My.Application.Info.DirectoryPath & "\ParamsStdO1_SORECOP.o1umd"), _
                                               True, False, False, False, Nothing, Nothing)

                bolRet = bolRet Or DI.UserFields.AddValidValue("OEXD", "OPT1_TAX", "SORECOP", "SORECOP")


                'Init si non présent
                If CInt(SBOTools.GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_SORECOP""")) = 0 Then
                    Dim o As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("OPT1_SORECOP")

                    ' After its title line this csv has seven columns per line: Code, Name,
                    ' Description, PallierBas, PallierHaut, TypePrix, MontantS; there are no
                    ' Categorie or Flux columns here.
                    Dim strContent As String = FileRead((My.Application.Info.DirectoryPath & "\ParamsStdO1_SORECOP.csv"), False, True, Nothing, True)
                    Dim MyStringReader As New System.IO.StringReader(strContent)
                    Dim strLine As String = MyStringReader.ReadLine 'Skip la ligne de titre
                    strLine = MyStringReader.ReadLine
                    Dim strVals() As String = strLine.Split(vbTab)

                    ' Same end condition as the DEEE loop: an empty line or the end of the text
                    ' ends the import.
                    While strLine <> ""

                        o.Code = strVals(0)
                        o.Name = strVals(1)
                        o.UserFields.Fields.Item("U_Description").Value = strVals(2)
                        o.UserFields.Fields.Item("U_PallierBas").Value = strVals(3)
                        o.UserFields.Fields.Item("U_PallierHaut").Value = strVals(4)
                        o.UserFields.Fields.Item("U_TypePrix").Value = strVals(5)
                        o.UserFields.Fields.Item("U_MontantS").Value = strVals(6)

                        If o.Add <> 0 Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
                            Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans la table 'OPT1_SORECOP' : '" & strLine & "'" & vbNewLine & "Avec le message suivant : " & SBOcomp.GetLastErrorDescription)
                        End If

                        strLine = MyStringReader.ReadLine
                        If strLine Is Nothing Then Exit While
                        strVals = strLine.Split(vbTab)

                    End While

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(o)


                    ' bolRet becomes True whenever rows were imported, whatever CheckInstall and
                    ' AddValidValue returned.
                    bolRet = True
                End If
            Catch ex As Exception
                Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la SORECOP via le message suivant : " & ex.Message, ex)
            End Try
            Return bolRet
        End Function


        ''' <summary>
        ''' Retourne le montant SORECOP pour un article pour 1u
        ''' </summary>
        ''' <param name="pItemCode">Le code article à manipuler</param>
        ''' <returns>Le montant SORECOP si trouvé</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSORECOPPriceForItm(pItemCode As String) As Double
            ' Same shape as the DEEE query, except that a non-Fixe price multiplies U_MontantS by
            ' the item's U_OPT1_CAP_STOCKAGE instead of its weight, e.g. 0.5 per unit with a value
            ' of 16 gives 8.
            Dim strSql As String = "SELECT" & _
                                   " CASE WHEN ""sorecop"".""U_TypePrix"" = 'Fixe' THEN" & _
                                   " CAST(COALESCE(""sorecop"".""U_MontantS"", 0) AS DECIMAL(19, 6))" & _
                                   " ELSE" & _
                                   " ""sorecop"".""U_MontantS"" * ""art"".""U_OPT1_CAP_STOCKAGE""" & _
                                   " END " & _
                                   " FROM ""OITM"" ""art""" & _
                                   " LEFT JOIN ""@OPT1_SORECOP"" ""sorecop"" ON ""sorecop"".""Code"" = ""art"".""U_OPT1_SORECOP""" & _
                                   " WHERE ""art"".""ItemCode"" = '" & StrClean(pItemCode, False) & "'" & _
                                   " UNION ALL " & _
                                   "SELECT 0"
            If IsB1HVersion Then
                strSql &= " FROM DUMMY"
            End If

            Return xVal(SBOTools.GetSelect(strSql))
        End Function
        ''' <summary>
        ''' Retourne le montant SORECOP pour un article pour la quantité passée en paramètre
        ''' </summary>
        ''' <param name="pItemCode">Le code article à manipuler</param>
        ''' <param name="pQuantity">La quantité à manipuler</param>
        ''' <returns>Le montant SORECOP calculé si trouvé</returns>
        ''' <remarks></remarks>
        Public Shared Function GetSORECOPAmountForItm(pItemCode As String, pQuantity As Double) As Double
            ' Same rounding as GetDEEEAmountForItm: a price of 8 for 3 units gives 24.
            Return Math.Round(SBOTools.ParamsStdO1.GetSORECOPPriceForItm(pItemCode) * pQuantity, 2)
        End Function
#End Region

#End Region

    End Class

    ''' <summary>
    ''' Adds a temporary alpha field OPT1_SBOT_TSTZU on ORDR if it does not exist, then looks it up
    ''' and removes it, so each successful call leaves the field absent; pTag only labels the error
    ''' messages.
    ''' </summary>
    Public Class DebugHelper
        Public Shared Sub TestRefCount(Optional pTag As String = "")
            Dim o As SAPbobsCOM.UserFieldsMD = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            Try
                If SBOTools.UDFExists("ORDR", "OPT1_SBOT_TSTZU") = False Then
                    o.TableName = "ORDR"
                    o.Name = "OPT1_SBOT_TSTZU"
                    o.Description = "ZU test temporaire"
                    o.Size = 1
                    o.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    o.ValidValues.Value = "Y"
                    o.ValidValues.Description = "Oui"
                    ' The Y/Oui pair fills the collection's current line; Add appends a new line,
                    ' which the N/Non pair then fills.
                    o.ValidValues.Add()
                    o.ValidValues.Value = "N"
                    o.ValidValues.Description = "Non"
                    o.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                    o.DefaultValue = "Y"

                    If o.Add <> 0 Then
                        Throw New Exception("Creation ZU test impossible (" & pTag & ") : " & SBOcomp.GetLastErrorDescription)
                    End If
                End If

                ' The field is found again through CUFD by table and alias because GetByKey needs
                ' the numeric FieldID; this also covers a field that existed before the call.
                Dim strFieldID As String = SBOTools.GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID""='ORDR' AND ""AliasID""='OPT1_SBOT_TSTZU'")

                If strFieldID = "" Then
                    Throw New Exception("Suppression ZU test impossible (" & pTag & ") : ZU introuvable")
                End If

                If o.GetByKey("ORDR", CInt(strFieldID)) Then
                    If o.Remove <> 0 Then
                        Throw New Exception("Suppression ZU test impossible (" & pTag & ") : " & SBOcomp.GetLastErrorDescription)
                    End If
                Else
                    Throw New Exception("Suppression ZU test impossible (" & pTag & ") : chargement ZU impossible")
                End If

                ' The COM object is released here on the normal path and in the Catch before
                ' rethrowing, so both exits free it.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(o)

            Catch ex As Exception
                System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
                Throw
            End Try
        End Sub
    End Class


End Class
