' Installs and queries the Ecotaxe setup of an SAP Business One company, using the DI API through
' SBOcomp and SQL through an ADO connection. CheckInstall runs the installation in a fixed order:
' first-pass fields, then the OPT1_ECOTAXE user object, then migration of the old DEEE and SORECOP
' rules into it, then the second-pass item fields, then replication of old item settings, then SQL
' functions and procedures, and finally formatted searches. Most steps first check what already
' exists, so the sequence can be run again on an installed company. Several of the other shared
' functions run the formatted-search query texts from resources as plain SQL, with their form
' placeholders replaced by literal values, to get expense codes, unit prices, amounts and
' exclusions outside a form.
Imports System.Xml
Imports System.IO
Imports ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports SAPbobsCOM
Imports LorriNo.SBOTools

''' <summary>
''' Holds only shared members and keeps no instance state, so every call reads and writes through
''' SBOcomp, ADO.ADOcnSBO or the connection passed in.
''' </summary>
Public Class clsEcotaxe
    ''' <summary>
    ''' Has two roles: it is the category under which every formatted search here is filed, and it
    ''' is the prefix of the item fields OPT1_Ecotaxe1 to OPT1_Ecotaxe3 created in pass 2 and read
    ''' by GetFretLineNum. Changing it changes both.
    ''' </summary>
    Const CategoryFMS As String = "OPT1_Ecotaxe"

    ''' <summary>
    ''' Returns True when any field, valid value or the UDO was added or changed, so a caller can
    ''' react to new metadata. pCheckInstallFMSIfMetaDataModified allows formatted searches to be
    ''' reinstalled only when metadata changed. pOverridesFMS forces them regardless.
    ''' </summary>
    Public Shared Function CheckInstall(Optional pCheckInstallFMSIfMetaDataModified As Boolean = True, Optional pOverridesFMS As Boolean = False) As Boolean
        Dim MetaDataModified As Boolean = False

        AddLog("Installation de la gestion de l'Ecotaxe", 3)

        ' Runs the connection check before any step below passes ADO.ADOcnSBO.
        ADO.VerifCnx()

        'Ajout des TUs et ZUs : d'abord dans tous les cas le générique Ecotaxe
        AddLog("Installation des TUs / ZUs (1ère passe)", 4)
        ' The pass-1 result starts the flag; later steps can only add to it.
        MetaDataModified = CheckInstallUMD(1)

        'Ajout de la table OPT1_ECOTAXE
        AddLog("Installation de l'UDO", 4)
        ' Or is used rather than OrElse, so CheckInstallUDO always runs even when pass 1 already
        ' changed metadata. The UDO must exist before SwitchParams pass 1, which opens its
        ' GeneralService.
        MetaDataModified = MetaDataModified Or CheckInstallUDO()

        'Copy de l'ancien paramétrage des DEEE et SORECOP vers OPT1_ECOTAXE
        AddLog("Récupération des règles d'ecotaxe (ancien système vers le nouveau)", 4)
        ' Migration acts only when @OPT1_ECOTAXE is empty, so running CheckInstall again does not
        ' copy the old rules twice. Its outcome does not feed the returned flag.
        SwitchParams(ADO.ADOcnSBO, 1)

        'Ajout des TUs et ZUs : ensuite dans tous les cas les anciennes DEEE et SORECOP
        AddLog("Installation des TUs / ZUs (2ème passe)", 4)
        ' Pass 2 creates OITM.U_OPT1_Ecotaxe1 to 3 with a size read from @OPT1_ECOTAXE.Code, so it
        ' has to follow the UDO step and precede the replication that writes those fields.
        MetaDataModified = MetaDataModified Or CheckInstallUMD(2)

        'Si copy des DEEE et SORECOP vers OPT1_ECOTAXE, il faut mettre à jour les nouvelles TUs avec les anciennes lorsque vide dans la fiche Article
        AddLog("Réplication du paramétrage DEEE/SORECOP dans les articles avec les règles d'Ecotaxe", 4)
        ' Copies the old DEEE and SORECOP item values into the new rule fields, only for items
        ' where all three new fields are still empty.
        SwitchParams(ADO.ADOcnSBO, 2)

        '---------------------------------------------------------------------------------------------------------------------

        'Ajout des fonctions SQL
        AddLog("Installation des fonctions SQL", 4)
        ' Not part of the returned flag; each SQL object is checked by existence or parameter
        ' count on every run.
        CheckInstallSQL(ADO.ADOcnSBO)

        'Ajout des FMS
        AddLog("Installation des FMS", 4)
        ' For example, with the defaults (True, False) on a company where nothing new was created,
        ' the flag is False and the searches are skipped. Passing pOverridesFMS True reinstalls
        ' them anyway.
        If (pCheckInstallFMSIfMetaDataModified AndAlso MetaDataModified) OrElse pOverridesFMS Then 'Si ADDON, gestion du rejeu avec /OverridesFMS
            CheckInstallFMS()
        End If

        'A utiliser pour les mises à jour suivantes
        Return MetaDataModified
    End Function

    ''' <summary>
    ''' Returns True when this pass added or renamed something. Pass 1 loads the field definitions
    ''' file and adjusts the expense-table field OPT1_EcoAddress. Any other pass number creates the
    ''' three item rule fields. The progress bar and label are only forwarded to
    ''' SBOTools.CheckInstall.
    ''' </summary>
    Public Shared Function CheckInstallUMD(pNumPasse As Integer, Optional ByRef pPBWinForm As Windows.Forms.ProgressBar = Nothing, Optional ByRef pLabelWinForm As Windows.Forms.Label = Nothing) As Boolean
        Try
            Dim MetaDataModified As Boolean = False

            If pNumPasse = 1 Then 'Premiere passe : générique
                ' Reads Ecotaxes.o1umd from the Ecotaxe folder under AppPath(True). Its Boolean
                ' result seeds the flag for this pass.
                MetaDataModified = SBOTools.CheckInstall(AppPath(True) & "Ecotaxe\Ecotaxes.o1umd", True, False, False, False, pPBWinForm, pLabelWinForm)

                'Pour V5 B1 Pays : Ajout de la valeur personnalisée "Ne pas appliquer"
                Dim sVal As String = GetUDFDescription("OEXD", "OPT1_EcoAddress")
                ' The description is compared with this exact text; any other text, including an
                ' older label, triggers the rename.
                If sVal <> "Ecotaxe : Appl. en vente" Then
                    ' Only a zero return from RenameUDF counts as a change; a non-zero return is
                    ' not raised here.
                    If RenameUDF("OEXD", "OPT1_EcoAddress", "Ecotaxe : Appl. en vente") = 0 Then
                        MetaDataModified = True
                    End If
                End If
                ' The valid value N is added once; on later runs ValidValueExists skips this whole
                ' block.
                If Not ValidValueExists("OEXD", "OPT1_EcoAddress", "N") Then
                    Dim oUDF As UserFieldsMD = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                    ' UserFieldsMD is keyed on the table name plus the numeric field ID, hence the
                    ' GetFieldID lookup. If GetByKey returns False, nothing is added and nothing
                    ' is reported.
                    If oUDF.GetByKey("OEXD", GetFieldID("OEXD", "OPT1_EcoAddress")) Then
                        oUDF.ValidValues.Add()
                        oUDF.ValidValues.Value = "N"
                        oUDF.ValidValues.Description = "Ne pas appliquer"
                        ' Update returns 0 on success; otherwise the DI API last-error text is
                        ' raised and wrapped by the outer handler.
                        If oUDF.Update <> 0 Then
                            Throw New Exception(SBOcomp.GetLastErrorDescription)
                        Else
                            MetaDataModified = True
                        End If
                    End If
                    ' Released whether or not GetByKey succeeded, so the metadata object does not
                    ' stay alive into the next metadata call.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
                End If
            Else
                ' Builds OPT1_Ecotaxe1, OPT1_Ecotaxe2 and OPT1_Ecotaxe3 on OITM and skips any that
                ' already exist, so a partly completed earlier run is finished here.
                For i = 1 To 3
                    If Not UDFExists("OITM", CategoryFMS & i.ToString) Then
                        Dim oUDF As UserFieldsMD = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields), UserFieldsMD)
                        oUDF.TableName = "OITM"
                        oUDF.Name = CategoryFMS & i.ToString
                        oUDF.Description = "Règle Ecotaxe " & i.ToString
                        oUDF.Type = BoFieldTypes.db_Alpha
                        ' The field length follows the current length of @OPT1_ECOTAXE.Code, so
                        ' any rule code fits. The UDO table must already exist for this lookup.
                        oUDF.Size = ColumnSize(ADO.ADOcnSBO, SBOcomp.CompanyDB, "@OPT1_ECOTAXE", "Code", SBOcomp.DbServerType)
                        ' The link to the object is set only above version 920000; other
                        ' versions get the manual warning below instead.
                        If SBOcomp.Version > 920000 Then oUDF.LinkedUDO = "OPT1_ECOTAXE"
                        ' On failure, the message names the field that could not be created,
                        ' together with the DI API error text.
                        If oUDF.Add <> 0 Then Throw New Exception("Impossible de créer le champ '" & CategoryFMS & i.ToString & "' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)

                        MetaDataModified = True
                    End If
                Next

                ' The warning appears only when at least one field was created in this run on a
                ' version at or below 920000, because LinkedUDO was not set there.
                If MetaDataModified AndAlso SBOcomp.Version <= 920000 Then
                    'Si ADDON et V5 B1 : L'ajout de OITM.U_OPT1_Ecotaxe1 (2 et 3) n'est pas initié
                    IXVINOR_ClassLib.frmMessageBoxOO.ShowMsg("ATTENTION : Pour les ZUs OITM.U_OPT1_Ecotaxe1 (2 et 3), vous devez faire le lien avec l'UDO OPT1_ECOTAXE", 1, "OK", Nothing, Nothing, "Installation manuelle", IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Warning)
                End If
            End If

            Return MetaDataModified
        Catch ex As Exception
            ' IIf builds the French ordinal: pass 1 gives 1ère, and any other number gives ème,
            ' for example 2ème.
            Throw New Exception("Erreur lors de l'installation des TUs / ZUs (" & pNumPasse.ToString & IIf(pNumPasse = 1, "ère", "ème") & " passe) : " & ex.Message & vbNewLine & ex.StackTrace, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the UDO was created in this call. The two formatted searches on its
    ''' form are checked on every call, whether or not the UDO was new.
    ''' </summary>
    Public Shared Function CheckInstallUDO() As Boolean

        Try
            Dim MetaDataModified As Boolean = False
            Dim oUDO As UserObjectsMD
            oUDO = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oUserObjectsMD), UserObjectsMD)

            ' A False return means the UDO is absent, so it is built from the embedded XML
            ' definition.
            If Not oUDO.GetByKey("OPT1_ECOTAXE") Then
                ' These two settings make GetBusinessObjectFromXML read the XML as a string in
                ' import format rather than as a file path.
                SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
                SBOcomp.XMLAsString = True

                ' Loading into an XmlDocument parses the resource first, so malformed XML fails
                ' here before it reaches the DI API.
                Dim xml As New XmlDocument
                ' A version strictly above 910200 selects the v9_1 definition; 910200 itself and
                ' anything lower use v9_0.
                If SBOcomp.Version > 910200 Then
                    xml.InnerXml = My.Resources.resEcotaxes.XML_UDO_v9_1
                Else
                    xml.InnerXml = My.Resources.resEcotaxes.XML_UDO_v9_0
                End If

                ' Index 0 takes the first object described in the XML string.
                oUDO = CType(SBOcomp.GetBusinessObjectFromXML(xml.InnerXml, 0), UserObjectsMD)

                ' Add returns 0 on success; any other value raises with the DI API error text.
                If oUDO.Add <> 0 Then Throw New Exception("Impossible de créer l'UDO OPT1_ECOTAXE : " & SBOcomp.GetLastErrorDescription)
                MetaDataModified = True
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDO)
            oUDO = Nothing

            'FMS sur UDO
            Dim s As String
            ' These two searches fill the expense code and expense name columns of the UDO form.
            ' Any non-zero return from CheckFormatedSearch is treated as a failure.
            s = "UDO \ Fret SAP associé"
            If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_UDOExpnsCode, "UDO_FT_OPT1_ECOTAXE", "18_U_E", "-1", Nothing, True) <> 0 Then
                Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
            End If

            s = "UDO \ Fret SAP Name associé"
            If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_UDOExpnsName, "UDO_FT_OPT1_ECOTAXE", "19_U_E", "-1", Nothing, True) <> 0 Then
                Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
            End If

            Return MetaDataModified

        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation de l'UDO : " & ex.Message & vbNewLine & ex.StackTrace, ex)
        End Try
    End Function

    ''' <summary>
    ''' pNumPasse 1 copies old rule rows into OPT1_ECOTAXE, or loads the standard CSV rules when an
    ''' old table is missing. Any other value copies old item settings into the new item fields. All
    ''' queries run on ADOcomp.
    ''' </summary>
    Public Shared Sub SwitchParams(ByRef ADOcomp As Connection, pNumPasse As Integer)
        If pNumPasse = 1 Then
            'On récupère les règles d'ecotaxe (ancien système vers le nouveau)
            Try
                ' The GeneralService for OPT1_ECOTAXE needs the UDO, which is why CheckInstall
                ' creates the UDO first.
                Dim oGS As GeneralService = SBOcomp.GetCompanyService.GetGeneralService("OPT1_ECOTAXE"), sReq As String = "SELECT COUNT(""Code"") AS ""Nb"" FROM ""@OPT1_ECOTAXE"""
                ' The count query returns one row. Its first item is the number of rules already
                ' stored; any value other than 0, even a single rule, prevents both the copy and
                ' the CSV load.
                Dim oCell As DataTable = QueryToDataTable(sReq, ADOcomp, "")

                'Seulement si la table du nouveau système est vide
                If oCell.Rows(0).Item(0) = 0 Then
                    'Calcul du code de frais SAP à associer à la DEEE
                    Dim Expns As Integer = 0
                    ' DEEE block: the expense code comes from the old parameters. A failure to
                    ' read it is swallowed and leaves Expns at 0, so the copied rules then carry
                    ' U_ExpnsCode 0.
                    Try
                        Try
                            Expns = ParamsStdO1.GetFretCode(ParamsStdO1.en_ParamStdO1Type.DEEE)
                        Catch ex As Exception

                        End Try

                        'COPY de la DEEE
                        sReq = "SELECT * FROM ""@OPT1_DEEE"""
                        Try
                            ' A failed query is turned into the sentinel message "Pas de table
                            ' DEEE". The outer handler recognises this exact text and switches to
                            ' the standard setup.
                            oCell = QueryToDataTable(sReq, ADOcomp, "DEEE")
                        Catch ex As Exception
                            Throw New Exception("Pas de table DEEE")
                        End Try

                        ' Each old row becomes one header plus exactly one OPT1_ECOTAXEL line
                        ' holding the price type and amount. Code is copied unchanged, so old item
                        ' values copied by pass 2 still join to these rules.
                        For Each dr As DataRow In oCell.Rows
                            Dim oGDH As GeneralData = oGS.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)
                            GeneralDataSetProperty(oGDH, "Code", dr.Item("Code"))
                            GeneralDataSetProperty(oGDH, "Name", dr.Item("Name"))
                            GeneralDataSetProperty(oGDH, "U_Description", dr.Item("U_Description"))
                            GeneralDataSetProperty(oGDH, "U_PallierBas", dr.Item("U_PallierBas"))
                            GeneralDataSetProperty(oGDH, "U_PallierHaut", dr.Item("U_PallierHaut"))
                            GeneralDataSetProperty(oGDH, "U_Categorie", dr.Item("U_Categorie"))
                            GeneralDataSetProperty(oGDH, "U_Flux", dr.Item("U_Flux"))

                            ' Every DEEE rule gets the same expense code.
                            GeneralDataSetProperty(oGDH, "U_ExpnsCode", Expns)

                            Dim oGDL As GeneralData = oGDH.Child("OPT1_ECOTAXEL").Add
                            GeneralDataSetProperty(oGDL, "U_TypePrix", dr.Item("U_TypePrix"))
                            GeneralDataSetProperty(oGDL, "U_MontantS", dr.Item("U_MontantS"))
                            ' Add writes the header and its line in one call. An error here does
                            ' not carry the sentinel text, so the outer handler rethrows it.
                            oGS.Add(oGDH)
                        Next
                    Catch ex As Exception
                        ' Any error other than the sentinel is rethrown. Only the sentinel falls
                        ' through to the expense-code dialog.
                        If ex.Message <> "Pas de table DEEE" Then Throw New Exception("Erreur sur la copie de la DEEE : " & ex.Message & vbNewLine & ex.StackTrace, ex)
                        'Pas d'ancienne table : choix du code de frais et chargement du paramétrage standard
                        Dim F As New frmEcotaxe_FretChoice("DEEE")
                        ' The dialog lets the user pick the expense code. A value of 0 or less
                        ' means no standard rules are loaded.
                        F.ShowDialog()
                        Expns = F.ExpnsCode
                        ' The standard rules are loaded only when the dialog returned a positive
                        ' expense code.
                        If Expns > 0 Then CheckInstallDEEE(oGS, Expns)
                    End Try

                    'COPY de la SORECOP
                    'Vérifie le montant de fret du paramétrage
                    Expns = 0
                    Try
                        Try
                            Expns = ParamsStdO1.GetFretCode(ParamsStdO1.en_ParamStdO1Type.SORECOP)
                        Catch ex As Exception

                        End Try

                        sReq = "SELECT * FROM ""@OPT1_SORECOP"""

                        'Récupération des données de la SORECOP
                        Try
                            oCell = QueryToDataTable(sReq, ADOcomp, "SORECOP")
                        Catch ex As Exception
                            Throw New Exception("Pas de table SORECOP")
                        End Try

                        ' Same copy as for DEEE, except that category and flux are always set to
                        ' SORECOP instead of being read from the old rows.
                        For Each dr As DataRow In oCell.Rows
                            Dim oGDH As GeneralData = oGS.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)
                            GeneralDataSetProperty(oGDH, "Code", dr.Item("Code"))
                            GeneralDataSetProperty(oGDH, "Name", dr.Item("Name"))
                            GeneralDataSetProperty(oGDH, "U_Description", dr.Item("U_Description"))
                            GeneralDataSetProperty(oGDH, "U_PallierBas", dr.Item("U_PallierBas"))
                            GeneralDataSetProperty(oGDH, "U_PallierHaut", dr.Item("U_PallierHaut"))
                            GeneralDataSetProperty(oGDH, "U_Categorie", "SORECOP")
                            GeneralDataSetProperty(oGDH, "U_Flux", "SORECOP")

                            GeneralDataSetProperty(oGDH, "U_ExpnsCode", Expns)

                            Dim oGDL As GeneralData = oGDH.Child("OPT1_ECOTAXEL").Add
                            GeneralDataSetProperty(oGDL, "U_TypePrix", dr.Item("U_TypePrix"))
                            GeneralDataSetProperty(oGDL, "U_MontantS", dr.Item("U_MontantS"))
                            oGS.Add(oGDH)
                        Next
                    Catch ex As Exception
                        ' The same sentinel test as for DEEE, using the SORECOP message.
                        If ex.Message <> "Pas de table SORECOP" Then Throw New Exception("Erreur sur la copie de la SORECOP : " & ex.Message & vbNewLine & ex.StackTrace, ex)
                        'Pas d'ancienne table : choix du code de frais et chargement du paramétrage standard
                        Dim F As New frmEcotaxe_FretChoice("SORECOP")
                        F.ShowDialog()
                        Expns = F.ExpnsCode
                        ' The standard rules are loaded only when the dialog returned a positive
                        ' expense code.
                        If Expns > 0 Then CheckInstallSORECOP(oGS, Expns)
                    End Try
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oGS)
            Catch ex As Exception
                Throw New Exception("Erreur lors de la récupération des règles d'ecotaxe (ancien système vers le nouveau) : " & ex.Message, ex)
            End Try
        Else
            'Réplication du paramétrage DEEE/SORECOP dans les articles avec les règles d'Ecotaxe
            Try
                ' Both old item fields must exist, because the UPDATE reads them as columns.
                If UDFExists("OITM", "OPT1_DEEE") AndAlso UDFExists("OITM", "OPT1_SORECOP") Then
                    ' Only items with all three new fields NULL are touched, so values set by hand
                    ' or by an earlier run are kept. For example, an item with only Ecotaxe3
                    ' filled does not get its old DEEE or SORECOP value copied.
                    Dim sReq = "UPDATE ""OITM"" SET ""U_OPT1_Ecotaxe1"" = ""U_OPT1_DEEE"", ""U_OPT1_Ecotaxe2"" = ""U_OPT1_SORECOP"" WHERE ""U_OPT1_Ecotaxe1"" IS NULL AND ""U_OPT1_Ecotaxe2"" IS NULL AND ""U_OPT1_Ecotaxe3"" IS NULL"
                    ADOcomp.Execute(sReq)
                End If
            Catch ex As Exception
                Throw New Exception("Erreur lors de la réplication du paramétrage DEEE/SORECOP dans les articles avec les règles d'Ecotaxe : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates each function or procedure from the HANA or MSSQL resource text, chosen by
    ''' IsB1HVersion. Existing objects are left alone, except three whose parameter count shows an
    ''' older signature. Those are copied under a name with a year-month-day suffix, dropped and
    ''' recreated. ObjName tracks the current object so that every error names it.
    ''' </summary>
    Public Shared Sub CheckInstallSQL(ByRef pADOComp As Connection)
        Dim ObjName As String = ""
        'Modif des fonctions sql
        Try
            'Fonction 1er passe pour récupérer le prix de l'écotaxe en renvoyant son prix unitaire en fonction du poids (pour DEEE seulement)
            Try
                ObjName = "OPT1_Ecotaxe_fnGetUnitPrice_Weight"
                AddLog("Création de la fonction " & ObjName, 5)
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    ' IIf evaluates both resource arguments, although only the selected script is
                    ' executed.
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_Weight_HANA, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_Weight_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction 1er passe pour récupérer le prix de l'écotaxe en renvoyant son prix unitaire en fonction de la capacité (pour SORECOP seulement)
            Try
                ObjName = "OPT1_Ecotaxe_fnGetUnitPrice_CapStockage"
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_CapStockage_HANA, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_CapStockage_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction 2nd passe pour récupérer le code de frais à mettre dans le coût supplémentaire en ligne de documents de marketing de l'Ecotaxe DEEE
            Dim sOldFunctionName As String = "", sNewFunctionName As String = ""
            Try
                ObjName = "OPT1_Ecotaxe_fnGetExpnsCode"
                sNewFunctionName = ObjName
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_HANA, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_MSSQL))
                ElseIf ADOTools.GetParametersOfFunction(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType).Count < 5 Then
                    'Si version < VELSAVIO X, pas d'option PriceType F dans les paramètres de la fonction, donc utilisation de la version actuelle
                    Dim strDef = ADOTools.ObjectDefinition(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType)
                    ' The suffix is the current date in yyyyMMdd form, which keeps a copy of the
                    ' old definition before the drop.
                    sOldFunctionName = ObjName & "_" & Format(Now, "yyyyMMdd")
                    ' Replace renames every occurrence of ObjName in the definition text, not only
                    ' the one in the header.
                    pADOComp.Execute(strDef.Replace(ObjName, sOldFunctionName))
                    ADOTools.DropFunction(pADOComp, SBOcomp.CompanyDB, ObjName, ADOTools.en_DataServerTypes.adscMSSQL2000orOLDER)
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_HANA, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction 2nd passe pour récupérer le code de frais à mettre dans le coût supplémentaire en ligne de documents de marketing de l'Ecotaxe DEEE
            'qui vérifie si des montants non nuls s'appliquent (valide alors l'application de l'écotaxe)
            Try
                ObjName = "OPT1_Ecotaxe_fnGetExpnsCode_Val"
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_Val_HANA, My.Resources.resEcotaxes.SQL_fnGetExpnsCode_Val_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction 2nd passe pour récupérer le prix de l'écotaxe en se basant sur les critères de la règle d'écotaxe 1 par défaut (Code, Statut/DOM-TOM, Vos 2 pays)
            Try
                ObjName = "OPT1_Ecotaxe_fnGetUnitPrice"
                sNewFunctionName = ObjName
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_HANA, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_MSSQL))
                ElseIf ADOTools.GetParametersOfFunction(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType).Count < 6 Then
                    'Si version < VELSAVIO X, pas d'option PriceType F dans les paramètres de la fonction, donc utilisation de la version actuelle
                    Dim strDef = ADOTools.ObjectDefinition(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType)
                    sOldFunctionName = ObjName & "_" & Format(Now, "yyyyMMdd")
                    pADOComp.Execute(strDef.Replace(ObjName, sOldFunctionName))
                    ADOTools.DropFunction(pADOComp, SBOcomp.CompanyDB, ObjName, ADOTools.en_DataServerTypes.adscMSSQL2000orOLDER)
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_HANA, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction 2nd passe pour récupérer le prix de l'écotaxe en se basant sur les critères de la règle d'écotaxe 1 par défaut (Code, Statut/DOM-TOM, Vos 2 pays)
            'qui vérifie si des montants non nuls s'appliquent (valide alors l'application de l'écotaxe)
            Try
                ObjName = "OPT1_Ecotaxe_fnGetUnitPrice_Val"
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_Val_HANA, My.Resources.resEcotaxes.SQL_fnGetUnitPrice_Val_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            '------------------------------------
            ' Traitement des routines en dur
            '------------------------------------

            'Routine Ecotaxe qui bloque la finalisation des documents dont le montant de frais est écrasé et dont il manque la ligne d'Ecotaxes associés
            Try
                ObjName = "OPT1_Ecotaxe_spCheckDocument"
                sNewFunctionName = ObjName
                ' The procedure does nothing until TransactionNotification calls it. This code
                ' does not edit TransactionNotification, so after creation the user is given the
                ' call snippet to add.
                If Not ADOTools.ProcedureExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_spCheckDocument_HANA, My.Resources.resEcotaxes.SQL_spCheckDocument_MSSQL))
                    Dim sMsg = "ATTENTION : L'appel de la procédure """ & ObjName & """ doit être ajouté la TransactionNotification avec le script suivant :" & vbNewLine
                    Dim sToAdd = "-- OPT1_Ecotaxe : Blocage des documents non conformes (montant de fret en ligne avec exclusion)" & vbNewLine
                    ' The snippet follows the database syntax: HANA uses CALL with colon-prefixed
                    ' variables and LEFT on the object type, while MSSQL uses EXEC inside an IF
                    ' ... IN block.
                    If IsB1HVersion Then
                        sToAdd = sToAdd & "IF LEFT(:object_type, 20) = '23' OR LEFT(:object_type, 20) = '17' OR LEFT(:object_type, 20) = '22' OR LEFT(:object_type, 20) = '540000006' THEN" & vbNewLine & vbTab & "CALL """ & ObjName & """ (CAST(:list_of_cols_val_tab_del AS INTEGER), LEFT(:object_type, 20), transaction_type, :error, :error_message);" & vbNewLine & "END IF;"
                    Else
                        sToAdd = sToAdd & "IF @object_type IN ('23', '17', '22', '540000006')" & vbNewLine & "BEGIN" & vbNewLine & vbTab & "EXEC """ & ObjName & """ @list_of_cols_val_tab_del, @object_type, @transaction_type, @error, @error_message" & vbNewLine & "END"
                    End If
                    Dim sTitle As String = "Installation de la procédure " & ObjName
                    If frmMessageBoxOO.ShowMsg("Voulez-vous mettre la partie d'instruction SQL dans votre presse papier pour procéder à la modification de la TransactionNotification ?", 1, "Oui", "Non", Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Question) = 1 Then
                        'Met dans le presse papier le contenu a ajouter
                        Dim clipboard = My.Computer.Clipboard
                        ' Setting the clipboard requires a single-threaded apartment, so the text
                        ' is set on a dedicated STA thread.
                        Dim thdClipboard As New System.Threading.Thread(Sub() clipboard.SetText(sToAdd))
                        thdClipboard.SetApartmentState(System.Threading.ApartmentState.STA)
                        thdClipboard.Start()
                        ' This box pauses the installation until the user confirms that
                        ' TransactionNotification was edited.
                        frmMessageBoxOO.ShowMsg("Une fois la TransactionNotification modifiée, veuillez cliquer sur le bouton ""OK"" pour continuer.", 1, "OK", Nothing, Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Info)
                    Else
                        ' When the user declines the clipboard, the warning and the snippet are
                        ' shown together so they can be copied by hand.
                        frmMessageBoxOO.ShowMsg(sMsg & sToAdd, 1, "OK", Nothing, Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Info)
                    End If
                ElseIf (ADOTools.GetParametersOfProcedure(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType).Count - IIf(IsB1HVersion, 0, 2)) < 3 Then
                    Dim strDef = ADOTools.ObjectDefinition(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType)
                    sOldFunctionName = ObjName & "_" & Format(Now, "yyyyMMdd")
                    ' The rename uses sNewFunctionName, which holds the same name as ObjName at
                    ' this point.
                    pADOComp.Execute(strDef.Replace(sNewFunctionName, sOldFunctionName))
                    ADOTools.DropProcedure(pADOComp, SBOcomp.CompanyDB, ObjName, ADOTools.en_DataServerTypes.adscMSSQL2000orOLDER)
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_spCheckDocument_HANA, My.Resources.resEcotaxes.SQL_spCheckDocument_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Routine Ecotaxe articles POUR LES CREATIONS UNIQUEMENT
            Try
                ObjName = "OPT1_Ecotaxe_spCheckItem"
                ' spCheckItem is only created; an existing version is never compared or upgraded.
                If Not ADOTools.ProcedureExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_spCheckItem_HANA, My.Resources.resEcotaxes.SQL_spCheckItem_MSSQL))
                    Dim sMsg = "ATTENTION : L'appel de la procédure """ & ObjName & """ doit être ajouté la TransactionNotification avec le script suivant :" & vbNewLine
                    Dim sToAdd = "-- OPT1_Ecotaxe : Blocage des articles non conformes (Au moins 2 Ecotaxes sur frets non cumulables)" & vbNewLine
                    If IsB1HVersion Then
                        ' The call is filtered on object type '4' alone, and no transaction type
                        ' is passed, unlike the document procedure.
                        sToAdd = sToAdd & "IF LEFT(:object_type, 20) = '4' THEN" & vbNewLine & vbTab & "CALL """ & ObjName & """ (:list_of_cols_val_tab_del, LEFT(:object_type, 20), :error, :error_message);" & vbNewLine & "END IF;"
                    Else
                        sToAdd = sToAdd & "IF @object_type = '4'" & vbNewLine & "BEGIN" & vbNewLine & vbTab & "EXEC """ & ObjName & """ @list_of_cols_val_tab_del, @object_type, @error, @error_message" & vbNewLine & "END"
                    End If
                    Dim sTitle As String = "Installation de la procédure " & ObjName
                    If frmMessageBoxOO.ShowMsg("Voulez-vous mettre la partie d'instruction SQL dans votre presse papier pour procéder à la modification de la TransactionNotification ?", 1, "Oui", "Non", Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Question) = 1 Then
                        'Met dans le presse papier le contenu a ajouter
                        Dim clipboard = My.Computer.Clipboard
                        Dim thdClipboard As New System.Threading.Thread(Sub() clipboard.SetText(sToAdd))
                        thdClipboard.SetApartmentState(System.Threading.ApartmentState.STA)
                        thdClipboard.Start()
                        frmMessageBoxOO.ShowMsg("Une fois la TransactionNotification modifiée, veuillez cliquer sur le bouton ""OK"" pour continuer.", 1, "OK", Nothing, Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Info)
                    Else
                        frmMessageBoxOO.ShowMsg(sMsg & sToAdd, 1, "OK", Nothing, Nothing, sTitle, IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.Info)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

            'Fonction pour récupérer le code pays en fonction du code pays DOM TOM de la dom tom (de type N_Col ou DOM associée) concernée
            Try
                ' Created only if absent; an existing version is not checked for its signature.
                ObjName = "OPT1_Ecotaxe_fnDeclaration"
                If Not ADOTools.FunctionExists(pADOComp, SBOcomp.CompanyDB, ObjName, SBOcomp.DbServerType) Then
                    pADOComp.Execute(IIf(IsB1HVersion, My.Resources.resEcotaxes.SQL_fnDeclaration_HANA, My.Resources.resEcotaxes.SQL_fnDeclaration_MSSQL))
                End If
            Catch ex As Exception
                Throw New Exception(ObjName & " : " & ex.Message & vbNewLine & ex.StackTrace, ex)
            End Try

        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation des fonctions SQL : " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each document form listed, attaches three searches per freight slot plus one exclusion
    ''' search. It then attaches two searches on the application-country user table form. The first
    ''' failing CheckFormatedSearch aborts the rest.
    ''' </summary>
    Public Shared Sub CheckInstallFMS()
        Try
            ' ColFrets and ColGCDLX map the slot keys "1" to "3" to the column identifiers passed
            ' to CheckFormatedSearch for the expense code search and for the unit price search.
            Dim ColFrets As New Collection, ColGCDLX As New Collection
            ColFrets.Add("111", "1")
            ColFrets.Add("115", "2")
            ColFrets.Add("119", "3")

            ColGCDLX.Add("112", "1")
            ColGCDLX.Add("116", "2")
            ColGCDLX.Add("120", "3")

            ' Maps the same slot keys to the column identifiers that receive the VAT code search.
            Dim ColGCDLX_VatCodes = New Collection
            ColGCDLX_VatCodes.Add("127", "1")
            ColGCDLX_VatCodes.Add("133", "2")
            ColGCDLX_VatCodes.Add("145", "3")

            ' Each Duplet pairs a form type (Code) with the header table (Value) named in the
            ' query. OINV appears twice, once for each of its two form types.
            Dim ColDocs As New Collection
            ColDocs.Add(New Duplet("149", "OQUT", Duplet.enTypeString.Value)) 'OQUT
            ColDocs.Add(New Duplet("139", "ORDR", Duplet.enTypeString.Value)) 'ORDR
            ColDocs.Add(New Duplet("142", "OPOR", Duplet.enTypeString.Value)) 'OPOR
            ColDocs.Add(New Duplet("540000988", "OPQT", Duplet.enTypeString.Value)) 'OPQT
            ColDocs.Add(New Duplet("140", "ODLN", Duplet.enTypeString.Value)) 'ODLN
            ColDocs.Add(New Duplet("180", "ORDN", Duplet.enTypeString.Value)) 'ORDN
            ColDocs.Add(New Duplet("133", "OINV", Duplet.enTypeString.Value)) 'OINV
            ColDocs.Add(New Duplet("60090", "OINV", Duplet.enTypeString.Value)) 'Ecart de facturation OINV
            ColDocs.Add(New Duplet("179", "ORIN", Duplet.enTypeString.Value)) 'ORIN


            Dim s As String = ""

            'Regles standards
            For Each d As Duplet In ColDocs
                ' Three freight slots per document, matching the three item rule fields
                ' OPT1_Ecotaxe1 to 3.
                For iFret = 1 To 3
                    'Calcul du code de frais SAP pour chacun des 3 frets possibles de chaque écotaxe
                    s = d.Value & " / Fret " & iFret.ToString
                    ' The placeholders are filled for each slot and table. @[Table12] is the table
                    ' name without its first letter followed by 12, so OINV gives INV12.
                    If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_GetExpnsCode.Replace("@[FretNum]", iFret.ToString).Replace("@[Table]", d.Value).Replace("@[Table12]", Right(d.Value, d.Value.Length - 1) & "12"), d.Code, "38", ColFrets(iFret.ToString), "1", False) <> 0 Then
                        Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
                    End If

                    'Calcul du prix unitaire du fret d'ecotaxe pour chacun des 3 frets possibles de chaque écotaxe
                    s = d.Value & " / Fret " & iFret.ToString & " (DI)"
                    ' Same placeholders as the expense code search, with the target column taken
                    ' from ColGCDLX for the slot.
                    If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_GetUnitPrice.Replace("@[FretNum]", iFret.ToString).Replace("@[Table]", d.Value).Replace("@[Table12]", Right(d.Value, d.Value.Length - 1) & "12"), d.Code, "38", ColGCDLX(iFret.ToString), "21", False) <> 0 Then
                        Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
                    End If

                    'Calcul du code TVA associé à l'écotaxe DEEE
                    s = d.Value & " / Fret" & iFret.ToString & " - code TVA"

                    ' Removing the slot digit gives one search name per document for all three
                    ' slots: "OINV / Fret2 - code TVA" becomes "OINV / Fret - code TVA". The
                    ' target column still differs by slot, and error messages keep the name with
                    ' the digit.
                    If CheckFormatedSearch(CategoryFMS, s.Replace(iFret.ToString, ""), IIf(IsB1HVersion, My.Resources.resEcotaxes.FMS_GetVATCode_HANA, My.Resources.resEcotaxes.FMS_GetVATCode_MSSQL).Replace("@[Table]", d.Value), d.Code, "38", ColGCDLX_VatCodes(iFret.ToString), ColFrets(iFret.ToString), False) <> 0 Then
                        Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
                    End If
                Next

                'Exclusion ZalteRen des documents de marketing pour l'ecotaxe
                s = "Doc / Exclusion Ecotaxe"
                ' The name is the same for every document; only the form differs.
                If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_CardIsExclusion, d.Code, "U_OPT1_EcoExclu", "-1", "12", False) <> 0 Then
                    Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
                End If
            Next

            'Pays d'application de la règle concernée
            s = "Pays d'application / FretSAP"
            ' Uses the same expense-code query as the UDO form, attached to the U_FretSAP column
            ' of the OPT1_ECOTAXEP user table form. Its form ID is looked up at run time.
            If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_UDOExpnsCode, SBOTools.GetUserTableFormID("OPT1_ECOTAXEP"), "3", "U_FretSAP", Nothing, False) <> 0 Then
                Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
            End If

            'Liste déroulante des pays pour la L3 Pays d'application
            s = "Pays d'application / Pays"
            ' Attaches the country list query to the U_Pays column of the same user table form.
            If CheckFormatedSearch(CategoryFMS, s, My.Resources.resEcotaxes.FMS_CountryList, SBOTools.GetUserTableFormID("OPT1_ECOTAXEP"), "3", "U_Pays", Nothing, False) <> 0 Then
                Throw New Exception("Erreur sur " & s & " : " & SBOcomp.GetLastErrorDescription)
            End If
        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation des FMS : " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decimal values are converted to Double before SetProperty. A DBNull value skips the call, so
    ''' the field keeps its default. Strings, such as CSV fields, are passed through unchanged.
    ''' </summary>
    Private Shared Sub GeneralDataSetProperty(ByRef pGD As GeneralData, pPropertyName As String, pNewValue As Object)
        If pNewValue.GetType Is GetType(Decimal) Then pNewValue = CDbl(pNewValue)

        If pNewValue IsNot DBNull.Value Then pGD.SetProperty(pPropertyName, pNewValue)
    End Sub
    '-----------------------------------------------------------------------------

    'Code,Nom,Description,Pays d'origine,Seuil palier 1 (0-based kg),Seuil palier 2 (kg),Unité de mesure,Type de prix,Montant de la taxe (DEEE : €/kg - SORECOP : €/m3),Catégorie,Flux,Date de création dans Vos Consts,Remarques
    Private Shared Sub CheckInstallDEEE(ByRef pGS As GeneralService, pExpnsCode As Integer)
        ' Loads the standard DEEE rules from ParamsStdO1_DEEE.csv, a tab-separated file with one
        ' header line, and gives every rule pExpnsCode. Loading is skipped when the old @OPT1_DEEE
        ' table still holds rows.
        Try
            'Si la table FR n'a pas été supprimée ou que les données qu'elle contenait ont été supprimées, il faut la charger mais pas si déjà copiée précédemment
            Dim n As Integer = 0
            ' A failed count, such as when the table is missing, is swallowed and leaves n at 0,
            ' so loading goes ahead.
            Try
                n = GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_DEEE""")
            Catch ex As Exception
            End Try

            If n = 0 Then
                ' Read from the application directory, not from AppPath(True) as the field
                ' definitions are.
                Dim sFileCSV As String = FileRead(My.Application.Info.DirectoryPath & "\Ecotaxe\ParamsStdO1_DEEE.csv", False, True, Nothing, True)
                Dim SR As New StringReader(sFileCSV)
                Dim sRow As String = SR.ReadLine()
                ' The first ReadLine discards the header; the second gets the first data row.
                sRow = SR.ReadLine()
                'Chargement pour chaque ligne
                Dim aSplit As String() = sRow.Split(vbTab)
                ' A blank line ends the load, as does the end of the file.
                Do While sRow <> ""
                    'Code,Nom,Description,Pays d'origine,Seuil palier 1 (0-based kg),Seuil palier 2 (kg),Unité de mesure,Type de prix,Montant de la taxe (DEEE : €/kg - SORECOP : €/m3),Catégorie,Flux,Date de création dans Vos Consts,Remarques
                    Dim oGD As GeneralData = pGS.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)

                    ' Fields are mapped by index: 0 Code, 1 Name, 2 Description, 3 lower tier, 4
                    ' upper tier, 5 price type, 6 amount, 7 category, 8 flux. Any further fields
                    ' are ignored, and a row with fewer than 9 fields raises an index error.
                    GeneralDataSetProperty(oGD, "Code", aSplit(0)) 'Code
                    GeneralDataSetProperty(oGD, "Name", aSplit(1)) 'Nom
                    GeneralDataSetProperty(oGD, "U_Description", aSplit(2)) 'Description
                    GeneralDataSetProperty(oGD, "U_PallierBas", aSplit(3)) 'Seuil palier 1 (0-based kg)
                    GeneralDataSetProperty(oGD, "U_PallierHaut", aSplit(4)) 'Seuil palier 2 (kg)
                    GeneralDataSetProperty(oGD, "U_Categorie", aSplit(7)) 'Catégorie
                    GeneralDataSetProperty(oGD, "U_Flux", aSplit(8)) 'Flux

                    GeneralDataSetProperty(oGD, "U_ExpnsCode", pExpnsCode) 'Code de frais SAP associé

                    Dim oGDC As GeneralDataCollection = oGD.Child("OPT1_ECOTAXEL")
                    Dim oGDL As GeneralData = oGDC.Add
                    GeneralDataSetProperty(oGDL, "U_TypePrix", aSplit(5)) 'Type de prix
                    GeneralDataSetProperty(oGDL, "U_MontantS", aSplit(6)) 'Montant de l'écotaxe

                    Try
                        ' The failing row text is included in the error, so the bad CSV line can
                        ' be found.
                        pGS.Add(oGD)
                    Catch ex As Exception
                        Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans l'UDO 'OPT1_ECOTAXE' : '" & sRow & "'" & vbNewLine & "Avec le message suivant : " & ex.Message, ex)
                    End Try
                    ' The next row is read before the split, so the loop test sees it.
                    sRow = SR.ReadLine
                    If sRow Is Nothing Then Exit Do

                    aSplit = sRow.Split(vbTab)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGDL)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGDC)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGD)
                Loop
            End If
        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la DEEE via le message suivant : " & ex.Message, ex)
        End Try
    End Sub
    Private Shared Sub CheckInstallSORECOP(ByRef pGS As GeneralService, pExpnsCode As Integer)
        ' Same as CheckInstallDEEE, but for ParamsStdO1_SORECOP.csv and @OPT1_SORECOP. Category
        ' and flux are always SORECOP, so fields 7 and 8 are not read.
        Try
            'Si la table FR n'a pas été supprimée ou que les données qu'elle contenait ont été supprimées, il faut la charger mais pas si déjà copiée précédemment
            Dim n As Integer = 0
            Try
                n = GetSelect("SELECT COUNT(""Code"") FROM ""@OPT1_SORECOP""")
            Catch ex As Exception
            End Try

            If n = 0 Then
                Dim sFileCSV As String = FileRead(My.Application.Info.DirectoryPath & "\Ecotaxe\ParamsStdO1_SORECOP.csv", False, True, Nothing, True)

                'Chargement pour chaque ligne
                Dim SR As New StringReader(sFileCSV)
                Dim sRow As String = SR.ReadLine()
                sRow = SR.ReadLine()
                Dim aSplit As String() = sRow.Split(vbTab)
                Do While sRow <> ""
                    'Code,Nom,Description,Pays d'origine,Seuil palier 1 (0-based kg),Seuil palier 2 (kg),Unité de mesure,Type de prix,Montant de la taxe (DEEE : €/kg - SORECOP : €/m3),Catégorie,Flux,Date de création dans Vos Consts,Remarques
                    Dim oGD As GeneralData = pGS.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)

                    GeneralDataSetProperty(oGD, "Code", aSplit(0)) 'Code
                    GeneralDataSetProperty(oGD, "Name", aSplit(1)) 'Nom
                    GeneralDataSetProperty(oGD, "U_Description", aSplit(2)) 'Description
                    GeneralDataSetProperty(oGD, "U_PallierBas", aSplit(3)) 'Seuil palier 1 (0-based kg)
                    GeneralDataSetProperty(oGD, "U_PallierHaut", aSplit(4)) 'Seuil palier 2 (kg)
                    GeneralDataSetProperty(oGD, "U_Categorie", "SORECOP") 'Catégorie
                    GeneralDataSetProperty(oGD, "U_Flux", "SORECOP") 'Flux

                    GeneralDataSetProperty(oGD, "U_ExpnsCode", pExpnsCode) 'Code de frais SAP associé

                    Dim oGDC As GeneralDataCollection = oGD.Child("OPT1_ECOTAXEL")
                    Dim oGDL As GeneralData = oGDC.Add
                    GeneralDataSetProperty(oGDL, "U_TypePrix", aSplit(5)) 'Type de prix
                    GeneralDataSetProperty(oGDL, "U_MontantS", aSplit(6)) 'Montant de l'écotaxe

                    Try
                        pGS.Add(oGD)
                    Catch ex As Exception
                        Throw New Exception("Erreur lors de l'ajout de la ligne suivante dans l'UDO 'OPT1_ECOTAXE' : '" & sRow & "'" & vbNewLine & "Avec le message suivant : " & ex.Message, ex)
                    End Try
                    sRow = SR.ReadLine
                    If sRow Is Nothing Then Exit Do

                    aSplit = sRow.Split(vbTab)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGDL)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGDC)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGD)
                Loop
            End If
        Catch ex As Exception
            Throw New Exception("Erreur lors de l'installation du paramétrage standard ZalteRen de la SORECOP via le message suivant : " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the expense-code formatted-search text as plain SQL by replacing its form placeholders
    ''' with quoted literals; the exclusion becomes 'Y' or 'N'. StrClean is applied to each string
    ''' before quoting. xVal and then CInt turn the single result into an integer.
    ''' </summary>
    Public Shared Function GetFretCode(pItemCode As String, pFretNum As Integer, pCountryS As String, pCountryB As String, pU_OPT1_EcoExclu As Boolean, pObjType As Integer) As Integer
        Return CInt(xVal(GetSelect(My.Resources.resEcotaxes.FMS_GetExpnsCode.Replace("$[$38.1.0]", "'" & StrClean(pItemCode, False) & "'").Replace("@[FretNum]", pFretNum.ToString).Replace("$[@[Table12].CountryS]", "'" & StrClean(pCountryS, False) & "'").Replace("$[@[Table12].CountryB]", "'" & StrClean(pCountryB, False) & "'").Replace("$[@[Table].U_OPT1_EcoExclu]", "'" & IIf(pU_OPT1_EcoExclu, "Y", "N") & "'").Replace("$[@[Table].ObjType]", "'" & pObjType.ToString & "'"))))
    End Function
    Public Shared Function GetUnitPrice(pItemCode As String, pFretNum As Integer, pDocDate As Date, pCountryS As String, pCountryB As String, pU_OPT1_EcoExclu As Boolean, pObjType As Integer) As Double
        ' Starts from the same query text as the unit price formatted search, so both give the
        ' same price for the same inputs.
        Dim s As String = My.Resources.resEcotaxes.FMS_GetUnitPrice
        ' Both numeric placeholders are set to 1 so the query gives the price for one unit;
        ' GetAmount multiplies afterwards.
        s = s.Replace("$[$38.11.NUMBER]", "1").Replace("$[$38.213.NUMBER]", "1")
        s = s.Replace("$[$38.1.0]", "'" & StrClean(pItemCode, False) & "'")
        s = s.Replace("@[FretNum]", pFretNum.ToString)
        ' The document date is passed as a quoted literal formatted by Date2Str.
        s = s.Replace("$[$10.0.DATE]", "'" & Date2Str(pDocDate) & "'")
        s = s.Replace("$[@[Table12].CountryS]", "'" & StrClean(pCountryS, False) & "'")
        s = s.Replace("$[@[Table12].CountryB]", "'" & StrClean(pCountryB, False) & "'")
        s = s.Replace("$[@[Table].U_OPT1_EcoExclu]", "'" & IIf(pU_OPT1_EcoExclu, "Y", "N") & "'")
        s = s.Replace("$[@[Table].ObjType]", "'" & pObjType.ToString & "'")

        ' Logs the full query at level 6, so a wrong price can be replayed by hand.
        AddLog("clsEcotaxe.GetUnitPrice : Requête : " & s, 6)
        Return xVal(GetSelect(s))
    End Function
    Public Shared Function GetAmount(pItemCode As String, pFretNum As Integer, pDocDate As Date, pCountryS As String, pCountryB As String, pU_OPT1_EcoExclu As Boolean, pQuantity As Double, pObjType As Integer) As Double
        ' Rounds to 2 decimals after multiplying. For example, a unit price of 1.234 with quantity
        ' 2 gives 2.468, which rounds to 2.47.
        Return Math.Round(GetUnitPrice(pItemCode, pFretNum, pDocDate, pCountryS, pCountryB, pU_OPT1_EcoExclu, pObjType) * pQuantity, 2)
    End Function
    ''' <summary>
    ''' Returns a VAT group for the partner. With full rule context, it uses the VAT group of the
    ''' expense code chosen by the item rule; otherwise it uses the partner's own value.
    ''' </summary>
    Public Shared Function GetVatCode(pCardCode As String, Optional pItemCode As String = "", Optional pFretnum As Integer = 0, Optional pCountryS As String = "", Optional pCountryB As String = "", Optional pObjType As Integer = 0) As String
        Dim sRet As String = ""
        ' If any optional argument is left at its default (empty text or 0), the partner's
        ' ECVatGroup is returned without looking at the rules.
        If pItemCode = "" OrElse pFretnum = 0 OrElse pCountryS = "" OrElse pCountryB = "" OrElse pObjType = 0 Then
            'Renvoie la valeur par défaut
            sRet = "SELECT ""ECVatGroup"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "'"
        Else
            'Vérifie l'application par VatStatus
            sRet = "SELECT CASE WHEN c.""VatStatus"" <>'Y' THEN c.""ECVatGroup"" ELSE f.""VatGroupI"" END AS ""VatGroupI"" "
            ' The expense code comes from the SQL function installed by CheckInstallSQL, called
            ' with 5 arguments. When the partner's VatStatus is not Y, its ECVatGroup is used;
            ' otherwise the expense's VatGroupI is used.
            sRet &= "FROM ""OPT1_Ecotaxe_fnGetExpnsCode""('" & StrClean(pItemCode, False) & "', " & pFretnum.ToString & ", '" & StrClean(pCountryS, False) & "', '" & StrClean(pCountryB, False) & "', " & pObjType.ToString & ") expns "
            sRet &= "INNER join OCRD c ON c.""CardCode""= '" & StrClean(pCardCode, False) & "' "
            sRet &= "INNER JOIN OEXD f ON f.""ExpnsCode"" = expns.""ExpnsCode"""
        End If

        ' Both branches return the first value GetSelect reads from the query.
        Return GetSelect(sRet)
    End Function

    Public Shared Function CardCodeIsExclude(ByVal pCardCode As String) As Boolean
        ' True only when the search returns exactly Y.
        Return GetSelect(My.Resources.resEcotaxes.FMS_CardIsExclusion.Replace("$[$4.0.0]", "'" & StrClean(pCardCode, False) & "'")) = "Y"
    End Function

    ''' <summary>
    ''' The three management modes: none installed, the old per-tax tables, or the OPT1_ECOTAXE
    ''' object.
    ''' </summary>
    Public Enum en_EcotaxeManagement
        None
        DEEE_SORECOP_UDT
        Ecotaxe_UDO
    End Enum
    Public Shared Function PromptEcotaxeManagement(pDBName As String) As en_EcotaxeManagement
        ' Shows a modal dialog for pDBName and returns the mode the dialog reports.
        Dim F As New frmEcotaxePromptManagement(pDBName)
        F.ShowDialog()
        Return F.ReturnValue
    End Function

    ''' <summary>
    ''' Chooses the mode by presence: the UDO takes precedence over the old DEEE table, and neither
    ''' gives None. The lookup goes through SBOcomp; pComp is not read here.
    ''' </summary>
    Public Shared Function GetEcotaxeManagementInCompany(ByRef pComp As Company) As en_EcotaxeManagement

        AddLog("Vérification du système d'Ecotaxe ZalteRen embarqué dans la base", 6)

        'Verif présence de l'UDO OPT1_ECOTAXE
        Dim osUDO As UserObjectsMD = CType(SBOcomp.GetBusinessObject(BoObjectTypes.oUserObjectsMD), UserObjectsMD)
        AddLog("Vérification par présence de l'UDO ""OPT1_ECOTAXE""", 6)
        ' GetByKey returns a Boolean, so comparing with 0 tests for False.
        If osUDO.GetByKey("OPT1_ECOTAXE") = 0 Then
            AddLog("L'UDO ""OPT1_ECOTAXE"" n'existe pas => vérification par présence de l'UDT ""OPT1_DEEE""", 6)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(osUDO)
            If UDTExists("OPT1_DEEE") Then
                AddLog("L'UDT ""OPT1_DEEE"" existe => mode de gestion = " & en_EcotaxeManagement.DEEE_SORECOP_UDT.ToString, 6)
                Return en_EcotaxeManagement.DEEE_SORECOP_UDT
            Else
                AddLog("L'UDT ""OPT1_DEEE"" n'existe pas => nothing", 6)
                Return en_EcotaxeManagement.None
            End If
        Else
            AddLog("L'UDO ""OPT1_ECOTAXE"" existe => mode de gestion = " & en_EcotaxeManagement.Ecotaxe_UDO.ToString, 6)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(osUDO)
            Return en_EcotaxeManagement.Ecotaxe_UDO
        End If
    End Function

    Public Shared Sub ShowApplicationCountryParams(ByRef pADOcn As Connection)
        ' Opens the modal application-country dialog on the given connection.
        Dim F As New frmEcotaxeFretApplicationCountry(pADOcn)
        F.ShowDialog()
    End Sub

    ''' <summary>
    ''' Maps each expense code in OEXD to its name, read in name order. Dictionary.Add raises if a
    ''' code appears twice.
    ''' </summary>
    Public Shared Function GetFretsSAPList(ByRef pADOcn As Connection) As Dictionary(Of Integer, String)
        Dim d As New Dictionary(Of Integer, String)
        Dim dR As DataTable = QueryToDataTable("SELECT ""ExpnsCode"", ""ExpnsName"" FROM OEXD /*WHERE ""U_OPT1_EcoTypeCalc"" <> '-'*/ ORDER BY ""ExpnsName""", pADOcn, "")
        For Each oDR As DataRow In dR.Rows
            d.Add(oDR.Item("ExpnsCode"), oDR.Item("ExpnsName"))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Returns the slot (1, 2 or 3) whose item rule uses pFretSAP as its expense code, or 0 if none
    ''' does. Each step is traced to WebconnectDebug.log in the temp folder.
    ''' </summary>
    Public Shared Function GetFretLineNum(pItemCode As String, pFretSAP As Integer) As Integer
        'Renvoi le numéro de ligne de l'écotaxe sur laquelle est associée un code de frais SAP dans le paramétrage d'un article
        FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "GetFretLineNum début" & vbNewLine, True, False, Nothing)
        ' One SELECT per slot, joined with UNION ALL. An empty or unknown rule code gives no row
        ' for its slot because of the inner join. For example, if the Ecotaxe1 rule has expense 5
        ' and the Ecotaxe2 rule has expense 7, pFretSAP 7 returns 2.
        Dim sReq As String = "SELECT CAST(1 AS INTEGER) AS ""FretNum"", ""U_ExpnsCode"" " &
                        "FROM OITM art " &
                        "INNER JOIN ""@OPT1_ECOTAXE"" eco ON eco.""Code"" = art.""U_OPT1_Ecotaxe1"" " &
                        "WHERE art.""ItemCode"" = '" & StrClean(pItemCode, False) & "' " &
                        "UNION ALL " &
                        "SELECT CAST(2 AS INTEGER) AS ""FretNum"", ""U_ExpnsCode"" " &
                        "FROM OITM art " &
                        "INNER JOIN ""@OPT1_ECOTAXE"" eco ON eco.""Code"" = art.""U_OPT1_Ecotaxe2"" " &
                        "WHERE art.""ItemCode"" = '" & StrClean(pItemCode, False) & "' " &
                        "UNION ALL " &
                        "SELECT CAST(3 AS INTEGER) AS ""FretNum"", ""U_ExpnsCode"" " &
                        "FROM OITM art " &
                        "INNER JOIN ""@OPT1_ECOTAXE"" eco ON eco.""Code"" = art.""U_OPT1_Ecotaxe3"" " &
                        "WHERE art.""ItemCode"" = '" & StrClean(pItemCode, False) & "'"
        FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "GetFretLineNum sReq= " & sReq & vbNewLine, True, False, Nothing)
        ' VerifCnx is called only when no connection object exists; the second test only logs the
        ' outcome.
        If ADO.ADOcnSBO Is Nothing Then
            FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "PAS DE CONNECTION 1" & vbNewLine, True, False, Nothing)
            ADO.VerifCnx()
        Else
            FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "CONNECTION 1 OK" & vbNewLine, True, False, Nothing)
        End If
        If ADO.ADOcnSBO Is Nothing Then
            FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "PAS DE CONNECTION 2" & vbNewLine, True, False, Nothing)

        End If
        Dim dt As DataTable = QueryToDataTable(ADO.ADOcnSBO, sReq, "")

        FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "fIN REQUETE" & vbNewLine, True, False, Nothing)

        FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "GetFretLineNum dt.Rows.Count= " & dt.Rows.Count.ToString & vbNewLine, True, False, Nothing)
        For Each dr As DataRow In dt.Rows
            FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\WebconnectDebug.log", Format(Now, "HH:mm:ss : ") & "GetFretLineNum dr(""U_ExpnsCode"") , dr(""FretNum"") = " & dr.Item("U_ExpnsCode").ToString & " , " & dr.Item("FretNum").ToString & vbNewLine, True, False, Nothing)
            ' The comparison is on text, and the first matching slot in row order wins.
            If dr.Item("U_ExpnsCode").ToString = pFretSAP.ToString Then Return dr.Item("FretNum")
        Next

        Return 0
    End Function

    Public Shared Function GetVatCodeFromOEXD(ByVal pExpenseCode As String) As String
        ' Val takes the leading number of the text, so "12abc" gives 12 and non-numeric text gives
        ' 0. The number is inserted unquoted. Returns the expense's VatGroupI.
        Return GetSelect("SELECT ""VatGroupI"" FROM OEXD WHERE ""ExpnsCode"" = " & CLng(Val(pExpenseCode)).ToString)
    End Function
    Public Shared Function GetVatCodeOFromOEXD(ByVal pExpenseCode As String) As String
        ' Same lookup as GetVatCodeFromOEXD, returning VatGroupO instead.
        Return GetSelect("SELECT ""VatGroupO"" FROM OEXD WHERE ""ExpnsCode"" = " & CLng(Val(pExpenseCode)).ToString)
    End Function

End Class
