' These helpers fill receiver and attachment collections from an export form's grids, and they add
' and open attachment rows. They also duplicate an export together with its parameters, receivers
' and attachments, and they re-save exports whose alias check reports a change. For the scheduled
' service, they stop it, mail support about a failure and find the parameter database for the DI
' API company. Each UI helper takes its control as Object plus an enFormManager, and that value
' picks which cast is applied, so the control must match the mode. CheckCnxParamFromSBOcomp fills
' the shared SBOcomp, _AdocnParams and _IsHanaParamsCon, and CheckAliasExports queries through
' AdocnParams, so it needs a working parameter connection first.
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports LorriNo.SBOTools
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports B1_CrystalBox_Tools.clsExport
Imports System.Windows.Forms

Partial Public Class B1CrystalBox_Tools
    ''' <summary>
    ''' Name of the parameter database: CheckCnxParamFromSBOcomp looks for it on the company's
    ''' server, and the HANA schema set there uses the same literal name.
    ''' </summary>
    Public Const DatabaseName As String = "IXVINOR_CrystalParams"
    Public Const AppName As String = "B1-CrystalBox"
    ''' <summary>
    ''' Windows service name given to ServiceController in StopService.
    ''' </summary>
    Public Const SrvName As String = "B1CrystalBoxSrv"
    Public Const K As String = "<ENCRYPTION_KEY>"

    ''' <summary>
    ''' Column 0 holds the address, and columns 1 to 3 map to the NotifEmail, NotifEmailCC and
    ''' NotifEmailCCi arguments of Add, while NotifSAP is always passed as False. A row is skipped
    ''' when its address is empty or none of the three flags is set. For example, the SBO row
    ''' ("a@b", "N", "Y", "N") becomes Add("a@b", False, False, True, False).
    ''' </summary>
    Public Shared Sub ExternalEmailsToClsReceivers(ByRef pGrid As Object, ByRef pClsReceivers As clsReceivers, pFormManager As enFormManager)

        Dim RowNumber As Integer


        Try
            Select Case pFormManager
                Case enFormManager.Sbo
                    Dim Grid As SAPbouiCOM.Grid
                    Dim DataTable As SAPbouiCOM.DataTable

                    Grid = pGrid
                    DataTable = Grid.DataTable

                    For RowNumber = 0 To DataTable.Rows.Count - 1
                        ' In the SBO grid the flags are "Y"/"N" strings; And/Or do not
                        ' short-circuit, so all four cells are read for each row.
                        If DataTable.GetValue(0, RowNumber) <> "" And (DataTable.GetValue(1, RowNumber) = "Y" Or DataTable.GetValue(2, RowNumber) = "Y" Or DataTable.GetValue(3, RowNumber) = "Y") Then
                            pClsReceivers.Add(DataTable.GetValue(0, RowNumber), False, DataTable.GetValue(1, RowNumber) = "Y", DataTable.GetValue(2, RowNumber) = "Y", DataTable.GetValue(3, RowNumber) = "Y")
                        End If
                    Next
                    DataTable = Nothing

                Case enFormManager.Win
                    Dim Grid As DataGridView
                    Grid = pGrid

                    For RowNumber = 0 To Grid.Rows.Count - 1
                        ' In the WinForms grid the flag cells are used directly as Booleans and
                        ' combined with Or, as checkbox columns would supply.
                        If Grid.Rows(RowNumber).Cells(0).Value <> "" And (Grid.Rows(RowNumber).Cells(1).Value Or Grid.Rows(RowNumber).Cells(2).Value Or Grid.Rows(RowNumber).Cells(3).Value) Then
                            pClsReceivers.Add(Grid.Rows(RowNumber).Cells(0).Value, False, Grid.Rows(RowNumber).Cells(1).Value, Grid.Rows(RowNumber).Cells(2).Value, Grid.Rows(RowNumber).Cells(3).Value)
                        End If
                    Next

            End Select

        Catch ex As Exception
            ' Only the message of the inner exception is kept, prefixed with the mode so the
            ' caller can tell which branch failed.
            Throw New Exception("ExternalEmailsToClsReceivers (" + pFormManager.ToString + ") : " + ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Each attachment is stored as directory + "\" + file name. The SBO DataTable keeps the name
    ''' in column 0 and the directory in column 1, and the ListView keeps the name in Text and the
    ''' directory in SubItems(1), which is the layout AddAttachmentToListView writes.
    ''' </summary>
    Public Shared Sub AttachmentsToClsAttachments(ByRef pGrid As Object, ByRef pClsAttachments As clsAttachments, pFormManager As enFormManager)

        Dim RowNumber As Integer

        Try
            Select Case pFormManager
                Case enFormManager.Sbo
                    Dim Grid As SAPbouiCOM.Grid
                    Dim DataTable As SAPbouiCOM.DataTable

                    Grid = pGrid
                    DataTable = Grid.DataTable

                    For RowNumber = 0 To DataTable.Rows.Count - 1
                        pClsAttachments.Add(DataTable.GetValue(1, RowNumber) + "\" + DataTable.GetValue(0, RowNumber))
                    Next
                    DataTable = Nothing

                Case enFormManager.Win

                    Dim Grid As ListView
                    Grid = pGrid

                    For Each ListItems As ListViewItem In Grid.Items
                        pClsAttachments.Add(ListItems.SubItems(1).Text + "\" + ListItems.Text)
                    Next

            End Select

        Catch ex As Exception
            Throw New Exception("ParamsRPTToClsParams (" + pFormManager.ToString + ") : " + ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Adds one row holding the file name, its directory and its last write time as dd/MM/yyyy
    ''' HH:mm:ss. When the file no longer exists, nothing is added and the user gets a message
    ''' instead.
    ''' </summary>
    Public Shared Sub AddAttachmentToListView(ByRef pGrid As Object, pFilePath As String, pFormManager As enFormManager)

        Dim Index As Integer
        Dim File As System.IO.FileInfo

        If System.IO.File.Exists(pFilePath) Then
            File = New System.IO.FileInfo(pFilePath)
            Select Case pFormManager
                Case enFormManager.Sbo
                    Dim SAPGrid As SAPbouiCOM.Grid
                    SAPGrid = pGrid
                    ' The SBO grid is filled in its last row, and then a new empty row is
                    ' appended, so a blank row stays at the end for the next file. For example,
                    ' with 3 rows, index 2 is written and the table grows to 4. The table must
                    ' already have a row, or Index would be -1.
                    Index = SAPGrid.DataTable.Rows.Count - 1
                    SAPGrid.DataTable.SetValue("FileName", Index, File.Name)
                    SAPGrid.DataTable.SetValue("FilePath", Index, File.Directory.FullName)
                    SAPGrid.DataTable.SetValue("LastUpdateDate", Index, File.LastWriteTime.ToString("dd/MM/yyyy HH:mm:ss"))
                    SAPGrid.DataTable.Rows.Add()

                Case enFormManager.Win
                    Dim ListView As ListView
                    Dim ListViewItem As ListViewItem

                    ListView = pGrid
                    ListViewItem = ListView.Items.Add(File.Name)
                    ' Lets the subitems be styled independently of the item.
                    ListViewItem.UseItemStyleForSubItems = False
                    ListViewItem.SubItems.Add(File.Directory.FullName)
                    ' The subitem order (directory first, date second) matters, because
                    ' ConsultAttachment and AttachmentsToClsAttachments read SubItems(1) as the
                    ' directory.
                    ListViewItem.SubItems.Add(File.LastWriteTime.ToString("dd/MM/yyyy HH:mm:ss"))

            End Select
        Else
            Select Case pFormManager
                Case enFormManager.Sbo
                    ' Tells the user the attachment no longer exists and will not appear in the
                    ' list.
                    SBOapp.MessageBox("La pièce jointe '" & pFilePath & "' n'existe plus" & vbCrLf & "Elle ne sera donc pas présente dans la liste.")
                Case enFormManager.Win
                    MsgBox("La pièce jointe '" & pFilePath & "' n'existe plus" & vbCrLf & "Elle ne sera donc pas présente dans la liste.", MsgBoxStyle.Exclamation)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Opens the selected attachment with whatever program the shell associates with it. The SBO
    ''' branch takes the first row in selection order, while the WinForms branch acts only when
    ''' exactly one item is selected. Errors are shown to the user and not rethrown.
    ''' </summary>
    Public Shared Sub ConsultAttachment(ByRef pGrid As Object, pFormManager As enFormManager)
        Select Case pFormManager
            Case enFormManager.Sbo
                Dim Grid As SAPbouiCOM.Grid

                Grid = CType(pGrid, SAPbouiCOM.Grid)
                If Grid.Rows.SelectedRows.Count > 0 Then
                    Try
                        ' The selected grid row is converted with GetDataTableRowIndex before
                        ' reading, because grid rows and DataTable rows are addressed by separate
                        ' indexes.
                        Dim Chemin As String = Grid.DataTable.GetValue("FilePath", Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))) + "\" + Grid.DataTable.GetValue("FileName", Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                        ' The path is wrapped in quotes so a path with spaces reaches
                        ' Process.Start as a single target.
                        Process.Start("""" & Chemin & """")
                    Catch ex As Exception
                        SBOapp.MessageBox(ex.Message)
                    End Try
                End If

            Case enFormManager.Win
                Dim ListView As ListView
                ListView = pGrid
                If ListView.SelectedItems.Count = 1 Then
                    Dim SelectedItem As ListViewItem = ListView.SelectedItems(0)
                    Try
                        Process.Start("""" & SelectedItem.SubItems(1).Text + "\" & SelectedItem.Text & """")
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical)
                    End Try
                    SelectedItem = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Permet de dupliquer l'export passé en paramètre (ajoute ' (bis)' au nom sauf si un code de fichier RPT est passé) 
    ''' </summary>
    ''' <param name="pExport">Export à dupliquer</param>
    ''' <returns>Code de l'Export nouvellement créé</returns>
    Public Shared Function DuplicationExport(ByRef pExport As clsExport, ByRef pCnADO As ADODB.Connection, Optional pCodeFileRPT As String = "") As Integer

        ' Receives the value returned by Save on the new header, and that value then keys every
        ' child collection created below.
        Dim CodeExport As Integer
        Dim ExportParamsRPT As clsParamsRPT
        Dim ExportReceivers As clsReceivers
        Dim ExportAttachments As clsAttachments
        Dim rs As New ADODB.Recordset

        ' Order matters: the source is loaded, the header is saved first to obtain the new code,
        ' and then parameters, receivers and attachments are saved under that code. With no file
        ' code, the name is cut to 94 characters (201 - 107) and " (bis)" is appended, so a
        ' 120-character name gives 100 characters and a 30-character name gives 36. With a file
        ' code, the name is kept and only FileCode changes. IIf evaluates both branches, so
        ' Substring always runs, but its length never exceeds the name's own length.
        Try

            'Chargement de l'export
            pExport.Load()

            'Duplication de l'entete de l'export
            CodeExport = New clsExport("", pCnADO, IXVINOR_ClassLib.Objets.enExecMode.Duplicate) With {
                .Name = CType(IIf(pCodeFileRPT = "",
                                  pExport.Name.Substring(0, CType(IIf(pExport.Name.Length > 201 - 107, 94, pExport.Name.Length), Integer)) + " (bis)",
                                  pExport.Name), String),
                                  .FileCode = CType(IIf(pCodeFileRPT = "", pExport.FileCode, pCodeFileRPT), String),
                                  .CnxName = pExport.CnxName,
                                  .CnxType = pExport.CnxType,
                                  .IfRow = pExport.IfRow,
                                  .ParamsRPTSQL = pExport.ParamsRPTSQL,
                                  .EmailSQL = pExport.EmailSQL,
                                  .Emailer = pExport.Emailer,
                                  .MailSubject = pExport.MailSubject,
                                  .MailBody = pExport.MailBody,
                                  .MailBodyForceHTML = pExport.MailBodyForceHTML,
                                  .MailBodyEncodingHTML = pExport.MailBodyEncodingHTML,
                                  .ExportFormatType = pExport.ExportFormatType,
                                  .ExportFilePath = pExport.ExportFilePath,
                                  .ExportFileName = pExport.ExportFileName,
                                  .ExportHTMLRefresh = pExport.ExportHTMLRefresh,
                                  .ExportHTMLRefreshURL = pExport.ExportHTMLRefreshURL,
                                  .Printer = pExport.Printer,
                                  .NumOfPrint = pExport.NumOfPrint,
                                  .AttachmentsSQL = pExport.AttachmentsSQL,
                                  .ScriptAfterSuccess = pExport.ScriptAfterSuccess,
                                  .ScriptAfterError = pExport.ScriptAfterError,
                                  .ErrorsLoopActive = pExport.ErrorsLoopActive,
                                  .ErrorsLoopNbMax = pExport.ErrorsLoopNbMax,
                                  .ErrorsLoopMailAlert = pExport.ErrorsLoopMailAlert}.Save

            'Duplication des paramètres de l'export
            ExportParamsRPT = New clsParamsRPT(CType(CodeExport, String), pCnADO)
            ' Parameters are copied key by key from htParamsValue, with each value read back
            ' through GetValue.
            For Each ValueP As String In pExport.ParamsRPT.htParamsValue.Keys
                ExportParamsRPT.Add(ValueP, pExport.ParamsRPT.GetValue(ValueP))
            Next
            ExportParamsRPT.Save()

            'Duplication des destinataires de l'export
            ExportReceivers = New clsReceivers(CType(CodeExport, String), pCnADO)

            ' Receivers are keyed by address, and each address's four notification flags are
            ' copied after conversion to Boolean.
            For Each Email As String In pExport.Receivers.htEmailsValues.Keys
                ExportReceivers.Add(Email, CType(pExport.Receivers.GetNotifSAP(Email), Boolean), CType(pExport.Receivers.GetNotifEmail(Email), Boolean), CType(pExport.Receivers.GetNotifEmailCC(Email), Boolean), CType(pExport.Receivers.GetNotifEmailCCi(Email), Boolean))
            Next
            ExportReceivers.Save()

            'Duplication des pièces jointes
            ExportAttachments = New clsAttachments(CType(CodeExport, String), pCnADO)
            ' Attachments are plain path strings, copied as they are.
            For Each Attachment As String In pExport.Attachments.lAttachments
                ExportAttachments.Add(Attachment)
            Next
            ExportAttachments.Save()


            ' If a later step throws, the header and any collections already saved are not removed
            ' here; the caller gets only the wrapped message.
            DuplicationExport = CodeExport

        Catch ex As Exception
            Throw New Exception("DuplicationExport : " + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads every export code from CRExports, opens each export in Modifier mode and saves it only
    ''' when CheckAliasExport returns True. The result is True if at least one export was saved and
    ''' False for an empty table. Exceptions are not caught, so exports saved before a failure stay
    ''' saved.
    ''' </summary>
    Public Shared Function CheckAliasExports() As Boolean

        'declaration des variables 
        Dim bNeedSaveExport As Boolean

        Dim CnScript As String

        Dim ExportsList As DataTable


        ' Quoted identifiers keep the query usable on HANA, where unquoted names are folded to
        ' upper case.
        CnScript = "SELECT ""Code"" FROM ""CRExports"""

        ExportsList = QueryToDataTable(CnScript, AdocnParams, "ExportsList")

        CheckAliasExports = False

        For Each rowExportsList As DataRow In ExportsList.Rows

            Dim ExportCode As String

            Dim Export As clsExport

            ExportCode = rowExportsList.Item(0).ToString()

            'Chargement de l'export 
            Export = New clsExport(ExportCode, AdocnParams, IXVINOR_ClassLib.Objets.enExecMode.Modifier)
            Export.Load()

            ' The result of the check alone decides whether this export is written back.
            bNeedSaveExport = Export.CheckAliasExport

            If bNeedSaveExport Then
                Export.Save()

                CheckAliasExports = True
            End If


        Next


    End Function

#Region "Planification"

    ''' <summary>
    ''' Sends a stop request to the SrvName service and returns without waiting for it to reach the
    ''' Stopped state. ServiceController throws if no service with that name exists.
    ''' </summary>
    Public Shared Sub StopService()

        'Déclaration des variables
        Dim srv As New ServiceController(SrvName)

        'On place le service sur arret
        srv.Stop()

    End Sub

    ''' <summary>
    ''' Mails the support address about a service stop caused by a DI API recordset failure,
    ''' including the failing script, the error message and the stack trace. It throws when no
    ''' support address is configured or when sending fails, so callers must handle that.
    ''' </summary>
    Public Shared Sub SendErrorMailForStopService(pScript As String, ex As Exception)

        Dim _pMailFrom As String
        Dim _pMailTo As String
        Dim _pMailSubject As String
        Dim _pMailBody As String
        Dim SMTPSRV As String
        Dim SMTPAUTH As Boolean
        Dim SMTPUSER As String
        Dim SMTPPASS As String
        Dim SMTPUSESSL As Boolean
        Dim Mail As IXVINOR_Mail.MailTools


        'Détermination du destinataire de l'email
        _pMailTo = GetEmailSupport()

        'Détermination des variables pour l'envoi de mail : SMTP, EMAIL
        SMTPSRV = GlobalGetSetting(AppName, "Params", "tServeurSMTP", "", Nothing)
        ' Each setting falls back to the default given here when it is absent under
        ' AppName/Params.
        SMTPUSESSL = GlobalGetSetting(AppName, "Params", "cUseSSL", False, Nothing)
        SMTPAUTH = GlobalGetSetting(AppName, "Params", "cSMTPAuth", False, Nothing)
        SMTPUSER = GlobalGetSetting(AppName, "Params", "tLoginSMTP", "", Nothing)
        ' The SMTP password is stored encrypted and is decrypted with K before use.
        SMTPPASS = StrDecrypt(GlobalGetSetting(AppName, "Params", "tPasswordSMTP", "", Nothing), K, False)
        ' The sender falls back to a fixed address when tExpediteur is not set.
        _pMailFrom = GlobalGetSetting(AppName, "Params", "tExpediteur", "b1-crystalbox@mail.example", Nothing)

        If _pMailTo <> "" Then

            'Détermination du mail
            'Sujet
            _pMailSubject = "[" + System.Environment.UserDomainName + "\" + My.Computer.Name + "]" + "[B1-CrystalBox] /!\ URGENT /!\ Arrêt du service B1-CrystalBox à cause d'un problème de connexion DI API"
            'Corps
            _pMailBody = "Le service a été arrêté à cause d'un problème de connexion DI API (récupération du Recordset) lors de l'exécution du script suivant : " & vbCrLf & pScript & vbCrLf & vbCrLf & "Message d'erreur généré : " & vbCrLf & ex.Message & ex.StackTrace

            'Envoi du mail 
            If SMTPAUTH Then
                ' Credentials are passed only when cSMTPAuth is set; otherwise the mail goes out
                ' with an empty user and password.
                Mail = New IXVINOR_Mail.MailTools(_pMailFrom, _pMailTo, _pMailSubject, _pMailBody, SMTPSRV, SMTPUSER, SMTPPASS, False, Nothing, SMTPUSESSL)
            Else
                Mail = New IXVINOR_Mail.MailTools(_pMailFrom, _pMailTo, _pMailSubject, _pMailBody, SMTPSRV, "", "", False, Nothing, SMTPUSESSL)
            End If

            'Envoi de mail au support en cas d'erreur pour le script batch
            If Not Mail.Send(True) Then
                Throw New Exception("Le mail d'erreur au support n'a pas pu être envoyé")
            End If

        Else
            Throw New Exception("L'email de support n'a pas été renseigné")
        End If

    End Sub

    ''' <summary>
    ''' Fonction qui vérifie si pour la base connectée en DI APi, il y a une ligne de paramétrage
    ''' et qu'il existe au moins une connexion paramétrée au niveau du service correspondante à la connexion de la DI Api
    ''' </summary>
    Public Shared Function CheckCnxParamFromSBOcomp(ByRef pSBOComp As SAPbobsCOM.Company) As Boolean

        'Initialisation de la société
        SBOcomp = pSBOComp


        Dim adoCnParams As ADODB.Connection
        Dim rs As SAPbobsCOM.Recordset

        ' This connection serves only to test whether DatabaseName exists on the server. SBOcomp
        ' was assigned from the argument just above, so the checks below read the same company.
        adoCnParams = LorriNo.SBOTools.GetADOcnx
        ' When the parameter database sits on the company's own server, it is opened directly.
        ' Otherwise, connection details are read from the @SYMETIX_CBOX_PARBASE user table, and
        ' the user is prompted until they work.
        If IXVINOR_ClassLib.ADOTools.DataBaseExists(adoCnParams, DatabaseName, SBOcomp.DbServerType) Then
            'Transformation de la connexion SAP en connexion ADO
            Dim ADODBcnX As New ADODB.Connection
            ' Without trusted authentication, the SQL login and password held by SBOTools are
            ' used.
            If Not SBOcomp.UseTrusted Then
                ADODBcnX.ConnectionString = IXVINOR_ClassLib.ADOTools.GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, LorriNo.SBOTools.SQLLogin, LorriNo.SBOTools.SQLPassword, SBOcomp.UseTrusted, DatabaseName)
            Else
                ADODBcnX.ConnectionString = IXVINOR_ClassLib.ADOTools.GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, "", "", SBOcomp.UseTrusted, DatabaseName)
            End If

            ADODBcnX.Open()

            If SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                ' On HANA, the schema is switched so that unqualified table names resolve in the
                ' parameter schema.
                ADODBcnX.Execute("SET SCHEMA ""IXVINOR_CrystalParams""")
            End If

            _AdocnParams = ADODBcnX
            ' Records whether the parameter connection is HANA for code that reads the flag later.
            _IsHanaParamsCon = IIf(SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, True, False)

        Else

            Dim formParamCnx As frmPlanifCnxSQL
            formParamCnx = New frmPlanifCnxSQL

            ' The form acts here as a holder for connection values: its fields are filled from the
            ' table and read back after ShowDialog.
            formParamCnx.LoadAndSaveParams = False

            'on vérifie que l'on a une ligne de paramétrage de connexion pour cette base
            'Si pas de paramétrage de connexion, on invite à le faire 
            While True

                'Initialisation conn
                Dim ADODBcnX As ADODB.Connection = Nothing

                ' The business object manager is disposed at the end of each pass.
                Using adoCmp As New LorriNo.SBOTools.DI.BusinessObjectManager(pSBOComp)
                    rs = CType(adoCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)


                    'Récupération de la ligne de paramétrage pour la base de données connectée
                    rs.DoQuery("SELECT * from ""@SYMETIX_CBOX_PARBASE""")
                    ' Only the first row is read; the insert below keeps the table at a single
                    ' row.
                    If Not rs.EoF Then
                        Try
                            formParamCnx.tServerName.Text = rs.Fields.Item("U_Server").Value
                            formParamCnx.cbServerType.Text = rs.Fields.Item("U_ServerType").Value
                            ' U_Trusted holds "Y" or "N"; only "Y" checks the integrated-security
                            ' box.
                            formParamCnx.cbCnxSec.Checked = If(rs.Fields.Item("U_Trusted").Value().ToString() = "Y", True, False)
                            formParamCnx.tbLog.Text = rs.Fields.Item("U_Login").Value.ToString()
                            formParamCnx.tbPass.Text = StrDecrypt(rs.Fields.Item("U_Password").Value, K)


                            ' Any exception while reading the row or connecting leaves ADODBcnX as
                            ' Nothing, which leads to the prompt below.
                            ADODBcnX = GetAdocnParams(formParamCnx.tServerName.Text, Str2ServerType(formParamCnx.cbServerType.Text), formParamCnx.cbCnxSec.Checked, formParamCnx.tbLog.Text, formParamCnx.tbPass.Text, False)
                        Catch ex As Exception
                            ADODBcnX = Nothing
                        End Try
                    End If

                    If ADODBcnX Is Nothing Then
                        'On affiche un message qui renvoit sur le paramétrage planifié de la base
                        If UDTExists("SYMETIX_CBOX_PARBASE") Then
                            If vbYes = MsgBox("Base de données de paramétrage introuvable ou paramètres de connexion non valides. Souhaitez-vous localiser la base de paramétrage Crystal-Box ? ", vbYesNo, "Base de paramétrage") Then
                                formParamCnx.ShowDialog()
                                ' Deleting before inserting leaves exactly one row, always with
                                ' Code and Name '0'.
                                rs.DoQuery("DELETE FROM ""@SYMETIX_CBOX_PARBASE""")

                                ' Each value passes through StrClean before it is placed in the
                                ' SQL literal, and the password is encrypted with K first.
                                rs.DoQuery("INSERT INTO ""@SYMETIX_CBOX_PARBASE"" (""Code"",""Name"", ""U_Server"", ""U_ServerType"", ""U_Trusted"",""U_Login"", ""U_Password"") Values ('0','0', " + vbCrLf + "'" + IXVINOR_ClassLib.Objets.StrClean(formParamCnx.tServerName.Text) + "','" + IXVINOR_ClassLib.Objets.StrClean(formParamCnx.cbServerType.Text) + "','" + IIf(formParamCnx.cbCnxSec.Checked, "Y", "N") + "'," + "'" + IXVINOR_ClassLib.Objets.StrClean(formParamCnx.tbLog.Text) + "'," + "'" + IXVINOR_ClassLib.Objets.StrClean(IXVINOR_ClassLib.Objets.StrCrypt(formParamCnx.tbPass.Text, K)) + "')")
                            Else
                                Return False
                            End If
                        Else
                            MsgBox("Base de données de paramétrage introuvable et base SAP non initialisée. " + vbCrLf + "Veuillez relancer l'add-on en manager", MsgBoxStyle.OkOnly, "Base de paramétrage")
                            Return False
                        End If

                    Else
                        'Connexion valide : Remplissage de la variable d'objet 
                        _AdocnParams = ADODBcnX
                        ' The HANA flag comes from the server type saved in the table row that
                        ' produced the working connection.
                        _IsHanaParamsCon = If(Str2ServerType(rs.Fields.Item("U_ServerType").Value) = SAPbobsCOM.BoDataServerTypes.dst_HANADB, True, False)
                        'La base de données de paramétrage est correctement paramétrée
                        Exit While
                    End If
                End Using

            End While

        End If

        'On vérifie que le service est considéré comme être planifié 
        Dim GS As IXVINOR_GeneralServiceSettings.clsGeneralSetting

        'Chargement du fichier de paramétrage général pour récupérer l'ensemble des connexions planifiées
        Try
            ' If the general settings cannot be loaded, the error is shown and the check fails.
            GS = GetGeneralSetting()
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        'Parcours des connexions paramétrées pour récupérer le dbcode des dbs
        Dim Col As New Collection
        Dim ContainsOneCnx As Boolean = False
        ' Keeps the names of service connections whose P_SERVEUR_DB equals the company database.
        ' For example, if three connections are set up and two point to this database, Col holds 2
        ' names and the function returns True.
        For i = 0 To GS.DBCount - 1
            If GS.DBItem(i).P_SERVEUR_DB = pSBOComp.CompanyDB Then
                If Not ContainsOneCnx Then ContainsOneCnx = True
                Col.Add(GS.DBItem(i).name)
            End If
        Next


        'Si pas de paramétrage de connexion, on affiche un message comme quoi il n'y a pas de connexion paramétrable dans le service
        If Col.Count = 0 Then
            MsgBox("Il n'y a pas de connexion paramétrée à votre base dans le service de B1-CrystalBox !")
            Return False
        Else
            Return True
        End If

    End Function

#End Region

End Class
