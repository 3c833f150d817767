' Holds one export definition, stored as a row of the "CRExports" table over an ADO connection,
' and runs that export. The constructor ties the child collections (RPT parameters, recipients,
' attachments) to the export code. Load fills the fields from the row, and Save inserts or updates
' the row before saving the children. Execute marks the row as executing and calls ExecuteExport,
' which builds a command line from the connection settings and from either fixed parameters or one
' parameter set per row of a parameter query. ExecuteCmdForParams completes each set with the
' export file, mail, attachments and SAP messages, then prints if a printer is set and runs the
' success script. On failure the error script runs and an error counter moves toward an alert
' mail.
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

''' <summary>
''' The public fields map one to one onto "CRExports" columns, and InsertionExport, MajExport and
''' Load each list them by hand, so a new column must be added in all three. CheckAliasExport walks
''' every public instance String field by reflection, so any new public String field also becomes
''' subject to the $x to $[x] rewrite when the export is saved.
''' </summary>
Public Class clsExport
    ''' <summary>
    ''' Stored as its integer value in the "CnxType" column. In ExecuteExport, Primary selects the
    ''' P_ server settings of the connection and RemoteReading selects the S_ settings, which must
    ''' be activated or the export fails.
    ''' </summary>
    Public Enum enCnxType
        Primary = 1
        RemoteReading = 2
    End Enum
    ''' <summary>
    ''' Stored as its integer value in "FileType". ExecuteCmdForParams maps each value to the
    ''' extension it appends to the export path: PDF .pdf, Word .doc, Excel .xls, RTF .rtf, HTML
    ''' .html, ExcelWorkBook .xls2, CSV .csv. Any other value falls back to .pdf.
    ''' </summary>
    Public Enum enExportFormat
        PDF = 1
        Word = 2
        Excel = 3
        RTF = 4
        HTML = 5
        ExcelWorkBook = 6
        CSV = 7
    End Enum
    ''' <summary>
    ''' SetErrorsCounter treats Init as a reset to 0 and every other value, including the default
    ''' Increment, as an increment of one.
    ''' </summary>
    Public Enum en_SetErrorsCounterMode
        Increment
        Init
    End Enum
    ''' <summary>
    ''' Set only in the constructor. An empty code means the export is not yet in the database: Save
    ''' then inserts it, while Remove and Execute refuse to run. After an insert the new code is
    ''' given to the children and returned, but this field keeps the value it was constructed with.
    ''' </summary>
    Public ReadOnly Code As String
    ''' <summary>
    ''' Must be non-empty for an insert. Execute also uses a non-empty Name as its signal to reload
    ''' the export from the database before running it.
    ''' </summary>
    Public Name As String = ""
    ''' <summary>
    ''' Placed into SQL without quotes, both in the INSERT subselect on "CRFiles" and in
    ''' ExecuteExport's lookup of the report path. It therefore has to be a literal the database
    ''' accepts as a "Code" value.
    ''' </summary>
    Public FileCode As String = ""
    ''' <summary>
    ''' Saved in the "DB" column and required for an insert. ExecuteExport uses it as the key for
    ''' both the DI API company connection and the database entry in the general settings.
    ''' </summary>
    Public CnxName As String = ""
    Public CnxType As enCnxType = enCnxType.Primary
    ''' <summary>
    ''' Connection to the parameter tables, passed in by the caller and shared with the child
    ''' collections. Every query on CRExports, CRFiles, CRParams, CRUsers and CRAttachments goes
    ''' through it. The user-written parameter, mail, attachment and script queries run instead on
    ''' the DI API company.
    ''' </summary>
    Private cnADO As ADODB.Connection

    ''' <summary>
    ''' When True, ExecuteExport adds the /ifrow switch to the command line. It is saved as 1 or 0.
    ''' </summary>
    Public IfRow As Boolean = False
    Public ParamsRPT As clsParamsRPT = Nothing
    ''' <summary>
    ''' Switches the whole run between two modes. When it is empty, parameters come from the fixed
    ''' "CRParams" rows held in a Hashtable. Otherwise this query runs on the company database and
    ''' each row becomes one parameter set, with every alias resolved against the current row by the
    ''' ...ViaParamsRPTSQL helpers.
    ''' </summary>
    Public ParamsRPTSQL As String = ""

    Public Receivers As clsReceivers = Nothing
    ''' <summary>
    ''' When empty, recipients are the flagged "CRUsers" rows. Otherwise this query runs on the
    ''' company database after alias resolution: the first column gives the address, and an optional
    ''' second column holding "CC" or "CCI" chooses the copy lists.
    ''' </summary>
    Public EmailSQL As String = ""
    ''' <summary>
    ''' Sender address. It is resolved for aliases and added as /mailfrom only when non-empty.
    ''' </summary>
    Public Emailer As String = ""
    Public MailSubject As String = ""
    Public MailBody As String = ""
    ''' <summary>
    ''' ForceHTML adds /forcehtml to the command. The body goes through TextToHTML only when both
    ''' this flag and MailBodyEncodingHTML are True.
    ''' </summary>
    Public MailBodyForceHTML As Boolean = False
    Public MailBodyEncodingHTML As Boolean = False

    Public ExportFormatType As enExportFormat = enExportFormat.PDF
    ''' <summary>
    ''' Directory and file name are joined with a backslash in ExecuteExport, and the file name is
    ''' first passed through CleanNomFichier. Both may contain aliases, which are resolved again for
    ''' each parameter set so that each set can write its own file.
    ''' </summary>
    Public ExportFilePath As String = ""
    Public ExportFileName As String = ""
    ''' <summary>
    ''' Refresh delay for the META tag added to HTML exports. For the HTML format, 0 is saved as 60,
    ''' and other formats save NULL. Load reads it back only for HTML, and the HTML patch runs only
    ''' when it is greater than 0.
    ''' </summary>
    Public ExportHTMLRefresh As Integer = 60
    Public ExportHTMLRefreshURL As String = ""

    ''' <summary>
    ''' Printing runs only when a printer name is set, and it runs whether or not an export path was
    ''' given.
    ''' </summary>
    Public Printer As String = ""
    ''' <summary>
    ''' Initialising an Integer with Nothing gives 0. The value is saved as is and sent to the
    ''' printer as the /nb switch.
    ''' </summary>
    Public NumOfPrint As Integer = Nothing

    ''' <summary>
    ''' When empty, attachments are the "CRAttachments" file paths that exist on disk. Otherwise the
    ''' first column of each row of this query, after alias resolution, is attached without any
    ''' existence check.
    ''' </summary>
    Public AttachmentsSQL As String = ""
    '   Objet d'attachement des PJ
    Public Attachments As clsAttachments = Nothing

    ''' <summary>
    ''' Both scripts run through a DI API recordset in ExportAfter after alias resolution. Before
    ''' resolution, "@[ERROR]" in the error script is replaced by the cleaned exception message.
    ''' </summary>
    Public ScriptAfterSuccess As String = ""
    Public ScriptAfterError As String = ""
    ''' <summary>
    ''' When active, each failed Execute compares ErrorsCounter with ErrorsLoopNbMax. Below the
    ''' maximum the stored counter is incremented; at or above it, an alert mail is sent to
    ''' ErrorsLoopMailAlert instead.
    ''' </summary>
    Public ErrorsLoopActive As Boolean = False
    Public ErrorsLoopNbMax As Integer = 10
    Public ErrorsLoopMailAlert As String = ""

    ''' <summary>
    ''' In-memory copy read by Load. SetErrorsCounter changes only the database column, so Execute
    ''' compares the value from the last Load, not the value after its own increment.
    ''' </summary>
    Private ErrorsCounter As Integer = 0

    ''' <summary>
    ''' Job mode shows the waiter window during a run. Service mode adds log lines and, in
    ''' ExportAfter, stops the service when the DI API recordset cannot be obtained.
    ''' </summary>
    Private ExecMode As IXVINOR_ClassLib.Objets.enExecMode
    ''' <summary>
    ''' Nothing until ExecuteExport connects it. ExecuteCmdForParams and ExportAfter take recordsets
    ''' from it, so they depend on that connection, and the alert mail subject shows an empty
    ''' company name while it is still Nothing.
    ''' </summary>
    Private oComp As SAPbobsCOM.Company = Nothing

    '   Chronomètre pour la mesure de la durée de l'export
    Private Executechrono As New IXVINOR_ClassLib.clsChrono(False, True)

    ''' <summary>
    ''' Only stores the code, the connection and the mode, and creates empty child collections bound
    ''' to the same code and connection. Nothing is read from the database until Load is called.
    ''' </summary>
    Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, ByRef pExecMode As IXVINOR_ClassLib.Objets.enExecMode)
        AddLog("", "Initialisation de l'export n°" & pCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
        Code = pCode
        cnADO = pCn
        ParamsRPT = New clsParamsRPT(pCode, pCn)
        Receivers = New clsReceivers(pCode, pCn)
        Attachments = New clsAttachments(pCode, pCn)
        ExecMode = pExecMode
    End Sub
    '   Sauvegarde de l'export
    Public Function Save() As Integer
        ' Returns the code of the saved export. The alias check runs first because it may rewrite
        ' field values that the INSERT or UPDATE then persists. Every exception is caught and
        ' shown in a message box, so a failed save ends without a Return and yields 0.
        Dim strLogPrefix As String = "SaveExport (" & Me.Code & ") "
        ' The log wording depends on whether Code is empty, which is the same test that decides
        ' between insert and update.
        Dim strLogTypePrefix As String = "Sauvegarde " & IIf(Me.Code <> "", "de l'export n° " & Me.Code, "d'un nouvel export")

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Try
            '   Vérifie que les alias du type $x ont été détectés puis remplacés dans l'export par $[x]
            Try
                '   Log
                AddLog(strLogPrefix, "Vérification des alias dans le parmétrage de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                ' CheckAliasExport rewrites the fields in place and returns True only if some
                ' alias changed. The message box then warns the user, so this path expects an
                ' interactive session.
                If Me.CheckAliasExport Then
                    '   Message d'alerte de renplacement des alias
                    MsgBox(Me.strMessageAlias, MsgBoxStyle.Exclamation, "Remplacement des alias $x")
                End If
            Catch ex As Exception
                ' Rethrown with the inner exception so the outer handler logs it and shows
                ' "SaveExport :" in a message box. The insert or update is then not attempted.
                Throw New Exception("Erreur lors de la vérification des alias dans l'export : " & ex.Message, (ex))
            End Try
            '   Sauvegarde de l'export dans la base
            Try
                ' An empty code means a new export, and the insert returns the code the database
                ' assigned to it.
                If Me.Code = "" Then
                    AddLog(strLogPrefix, "Création d'un nouvel export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   Nouvel export
                    Return InsertionExport()
                Else
                    AddLog(strLogPrefix, "Mise à jour de l'export n°" & Me.Code, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    '   Mise à jour de l'export
                    Return MajExport()

                End If
            Catch ex As Exception
                ' InsertionExport and MajExport catch their own exceptions and show their own
                ' message boxes, so this handler only sees what escapes them.
                Dim strMsg As String = "Erreur lors de la sauvegarde de l'export : " & ex.Message
                AddLog(strLogPrefix, strMsg & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                MsgBox(strMsg, MsgBoxStyle.Critical, "Sauvegarde d'export")
            End Try
        Catch ex As Exception
            AddLog(strLogPrefix, ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            MsgBox("SaveExport : " & ex.Message, MsgBoxStyle.Critical)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Function
    ''' <summary>
    ''' Validates that Name and CnxName are set, builds the INSERT, reads back the new code, then
    ''' saves the three child collections under that code. Any error is logged and shown in a
    ''' message box, after which the function returns 0.
    ''' </summary>
    Private Function InsertionExport() As Integer
        Const strLogPrefix As String = "CreateExport "
        Dim strLogTypePrefix As String = "Création d'un nouvel export"

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Try
            If Me.Name <> "" Then
                If Me.CnxName <> "" Then

                    AddLog(strLogPrefix, "Génération de la requête d'INSERT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   Génération de la requête d'INSERT
                    Dim rs As New ADODB.Recordset
                    Dim strReq As String
                    '   - Propriétés système (name, db etc...), Settings
                    '----------------------------------
                    '   Insertion dans CRExports
                    strReq = "INSERT INTO ""CRExports""(""CRFileCode"", ""Name"", ""ParamsSQL"", ""DB"", ""CnxType"", ""IfRow"", ""EmailsSQL"", ""EmailExpediteur"", ""MailSubject"", ""MailBody"", ""MailBodyForceHTML"", ""MailBodyEncodingHTML"", ""FileType"", ""PathSave"", ""NameSave"",""RefreshHTML"", ""RefreshHTML_URL"", ""PrinterName"", ""NumOfPrint"", ""AttachmentsSQL"", ""AfterScriptOnSuccess"", ""AfterScriptOnError"", ""AfterScriptErrorsLoopActive"", ""AfterScriptErrorsLoopNbMax"", ""AfterScriptErrorsLoopMailAlert"") "
                    ' The column list and this VALUES list are matched by position, so both must
                    ' change together. The file code is resolved through a subselect on "CRFiles",
                    ' which yields NULL when no file has that code.
                    strReq += "VALUES((SELECT ""Code"" FROM ""CRFiles"" WHERE ""Code""= " & Me.FileCode & "),"
                    ' Every free-text value goes through StrClean before it is wrapped in single
                    ' quotes.
                    strReq += "'" & StrClean(Me.Name) & "',"
                    strReq += "'" & StrClean(Me.ParamsRPTSQL) & "', "
                    strReq += "'" & StrClean(Me.CnxName) & "', "
                    ' ChangeType with the enum's own type code converts it to its underlying
                    ' Int32, so ToString gives "1" or "2" rather than the name "Primary" or
                    ' "RemoteReading".
                    strReq += Convert.ChangeType(Me.CnxType, Me.CnxType.GetTypeCode()).ToString & ", "
                    ' Booleans are written as the literals 1 and 0. Load reads them back by
                    ' testing for non-zero.
                    strReq += IIf(Me.IfRow = True, "1", "0") & ", "
                    strReq += "'" & StrClean(Me.EmailSQL) & "', "
                    strReq += "'" & StrClean(Me.Emailer) & "', "
                    strReq += "'" & StrClean(Me.MailSubject) & "', "
                    strReq += "'" & StrClean(Me.MailBody) & "', "
                    strReq += IIf(Me.MailBodyForceHTML = True, "1", "0") & ", "
                    strReq += IIf(Me.MailBodyEncodingHTML = True, "1", "0") & ", "
                    ' Stores the numeric format code; HTML, for example, is written as 5.
                    strReq += CInt(Me.ExportFormatType).ToString & ", "
                    strReq += "'" & StrClean(Me.ExportFilePath) & "', "
                    strReq += "'" & StrClean(Me.ExportFileName) & "', "
                    ' Refresh settings are stored only for HTML. A delay of 0 becomes "60" and 30
                    ' stays "30", while an empty URL becomes SQL NULL. Every other format writes
                    ' NULL, NULL.
                    If Me.ExportFormatType = enExportFormat.HTML Then
                        strReq += IIf(Me.ExportHTMLRefresh = 0, "60", Me.ExportHTMLRefresh.ToString) & ", "
                        strReq += IIf(Me.ExportHTMLRefreshURL = "", "NULL", "'" & StrClean(Me.ExportHTMLRefreshURL) & "'") & ", "
                    Else
                        strReq += "NULL, NULL, "
                    End If
                    strReq += "'" & StrClean(Me.Printer) & "', "
                    ' Unquoted integer, 0 unless a caller set it.
                    strReq += Me.NumOfPrint.ToString & ", "
                    strReq += "'" & StrClean(Me.AttachmentsSQL) & "', "
                    strReq += "'" & StrClean(Me.ScriptAfterSuccess) & "', "
                    strReq += "'" & StrClean(Me.ScriptAfterError) & "', "
                    strReq += IIf(Me.ErrorsLoopActive = True, "1", "0") & ", "
                    strReq += Me.ErrorsLoopNbMax.ToString & ", "
                    strReq += "'" & StrClean(Me.ErrorsLoopMailAlert) & "')"

                    AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                    AddLog(strLogPrefix, "Execution de la requête d'INSERT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    ' Runs the INSERT through Recordset.Open with the shared connection. The
                    ' statement returns no rows to read.
                    rs.Open(strReq, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                    AddLog(strLogPrefix, "Récupération du nouveau code du nouvel export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    ' The new key is read back as the highest "Code" in the table, which relies on
                    ' codes growing with each insert.
                    strReq = "SELECT MAX(""Code"") AS ""Code"" FROM ""CRExports"""
                    AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                    rs.Open(strReq, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    Dim newCode As String = rs.Fields("Code").Value.ToString()

                    AddLog(strLogPrefix, "Nouveau code => " & newCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    rs.Close()

                    AddLog(strLogPrefix, "Sauvegarde des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    ' The children are saved only after the parent row exists and after their
                    ' ExportCode is set to the new key. That order is what links their rows to
                    ' this export.
                    Me.ParamsRPT.ExportCode = newCode
                    Me.ParamsRPT.Save()

                    AddLog(strLogPrefix, "Sauvegarde des destinataires", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    Me.Receivers.ExportCode = newCode
                    Me.Receivers.Save()

                    AddLog(strLogPrefix, "Sauvegarde des pièces jointes", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    Me.Attachments.ExportCode = newCode
                    Me.Attachments.Save()

                    ' newCode is a String, and the function's Integer return type converts it
                    ' implicitly, so "15" comes back as 15.
                    Return newCode
                Else
                    ' This and the name check throw into the method's own handler, which logs and
                    ' shows the message. Nothing is written to the database in that case.
                    Throw New Exception("La base de données doit être renseigné !")
                End If
            Else
                Throw New Exception("La nom de l'export doit être renseigné !")
            End If
        Catch ex As Exception
            AddLog(strLogPrefix, ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            MsgBox("insertionExport : " & ex.Message, MsgBoxStyle.Critical)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Function
    ''' <summary>
    ''' Updates the row identified by Code with every column the insert writes except "CRFileCode",
    ''' so the report file tied to an export is not changed by a save. The children are saved
    ''' afterwards under the same code.
    ''' </summary>
    Private Function MajExport() As Integer
        Const strLogPrefix As String = "UpdateExport "
        Dim strLogTypePrefix As String = "Mise à jour de l'export n°" & Me.Code

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Try
            ' The SET list mirrors the INSERT's columns. A new column needs adding here as well as
            ' in InsertionExport and Load.
            AddLog(strLogPrefix, "Génération de la requête d'UPDATE", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            '   Génération de la requête d'UPDATE
            Dim rs As New ADODB.Recordset
            Dim strReq As String
            '   - Propriétés système (name, db etc...), Settings
            '----------------------------------
            '   Mise à jour dans CRExports
            strReq = "UPDATE ""CRExports"" SET ""Name"" = '" & StrClean(Me.Name) & "', "
            strReq += """ParamsSQL"" = '" & StrClean(Me.ParamsRPTSQL) & "', "
            strReq += """DB"" = '" & StrClean(Me.CnxName) & "', "
            strReq += """CnxType"" = " & Convert.ChangeType(Me.CnxType, Me.CnxType.GetTypeCode()).ToString & ", "
            strReq += """IfRow"" = " & IIf(Me.IfRow = True, "1", "0") & ", "
            strReq += """EmailsSQL"" = '" & StrClean(Me.EmailSQL) & "', "
            strReq += """EmailExpediteur"" = '" & StrClean(Me.Emailer) & "', "
            strReq += """MailSubject"" = '" & StrClean(Me.MailSubject) & "', "
            strReq += """MailBody"" = '" & StrClean(Me.MailBody) & "', "

            strReq += """MailBodyForceHTML"" = " & IIf(Me.MailBodyForceHTML = True, "1", "0") & ", "
            strReq += """MailBodyEncodingHTML"" = " & IIf(Me.MailBodyEncodingHTML = True, "1", "0") & ", "
            strReq += """FileType"" = " & CInt(Me.ExportFormatType).ToString & ", "
            strReq += """PathSave"" = '" & StrClean(Me.ExportFilePath) & "', "
            strReq += """NameSave"" = '" & StrClean(Me.ExportFileName) & "', "
            If Me.ExportFormatType = enExportFormat.HTML Then
                ' Same HTML rule as the insert: a delay of 0 is stored as 60, an empty URL as
                ' NULL, and non-HTML formats clear both columns.
                strReq += """RefreshHTML"" = " & IIf(Me.ExportHTMLRefresh = 0, "60", Me.ExportHTMLRefresh.ToString) & ", "
                strReq += """RefreshHTML_URL"" = " & IIf(Me.ExportHTMLRefreshURL = "", "NULL", "'" & StrClean(Me.ExportHTMLRefreshURL) & "'") & ", "
            Else
                strReq += """RefreshHTML"" = NULL, ""RefreshHTML_URL"" = NULL, "
            End If

            strReq += """PrinterName"" = '" & StrClean(Me.Printer) & "', "
            strReq += """NumOfPrint"" = " & Me.NumOfPrint.ToString & ", "

            strReq += """AttachmentsSQL"" = '" & StrClean(Me.AttachmentsSQL) & "', "

            strReq += """AfterScriptOnSuccess"" = '" & StrClean(Me.ScriptAfterSuccess) & "', "
            strReq += """AfterScriptOnError"" = '" & StrClean(Me.ScriptAfterError) & "', "
            strReq += """AfterScriptErrorsLoopActive"" = " & IIf(Me.ErrorsLoopActive = True, "1", "0") & ", "
            strReq += """AfterScriptErrorsLoopNbMax"" = " & Me.ErrorsLoopNbMax.ToString & ", "
            strReq += """AfterScriptErrorsLoopMailAlert"" = '" & StrClean(Me.ErrorsLoopMailAlert) & "'"
            ' Code is concatenated unquoted, so it must be a literal matching the numeric key.
            strReq += " WHERE ""Code"" = " & Me.Code

            AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
            AddLog(strLogPrefix, "Execution de la requête d'UPDATE", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            rs.Open(strReq, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            AddLog(strLogPrefix, "Sauvegarde des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            ' The children keep the export code given to them by the constructor or by Load, so no
            ' ExportCode assignment is needed before saving them.
            Me.ParamsRPT.Save()

            AddLog(strLogPrefix, "Sauvegarde des destinataires", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            Me.Receivers.Save()

            AddLog(strLogPrefix, "Sauvegarde des pièces jointes", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            Me.Attachments.Save()

            ' Returns the existing code converted to Integer. After a caught error the method
            ' falls through and returns 0.
            Return Me.Code
        Catch ex As Exception
            AddLog(strLogPrefix, ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            MsgBox("MajExport : " & ex.Message, MsgBoxStyle.Critical)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Function

    '   Suppression de l'export
    Public Sub Remove()
        ' Deletes only the "CRExports" row; this method issues no statement against the child
        ' tables. An empty code or a database error is logged and shown in a message box, not
        ' rethrown.
        Const strLogPrefix As String = "DeleteExport "
        Dim strLogTypePrefix As String = "Suppression de l'export n°" & Me.Code

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Dim rs As New ADODB.Recordset
        Try
            If Me.Code <> "" Then
                Dim strReq As String = "DELETE FROM ""CRExports"" WHERE ""Code"" = " & Me.Code

                AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                AddLog(strLogPrefix, "Execution de la requête de DELETE", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                rs.Open(strReq, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            AddLog(strLogPrefix, ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            MsgBox("RemoveExport : " & ex.Message)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Sub

    '   Chargement de l'export
    Public Sub Load()
        ' Fills every field from the "CRExports" row and rebuilds the three child collections from
        ' their own tables. Unlike Save, a failure is rethrown, with the export code in the
        ' message, so Execute's handler can record it.
        Dim strLogPrefix As String = "LoadExport (" & Me.Code & ") "
        Dim strLogTypePrefix As String = "Alimentation de l'export n°" & Me.Code & " (BDD vers objet)"

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Dim rs As New ADODB.Recordset
        Try
            Dim strReq As String = "SELECT *, CAST(""IfRow"" AS INTEGER) ""IfRowInt"" FROM ""CRExports"" WHERE ""Code"" = " & Me.Code
            AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
            AddLog(strLogPrefix, "Execution de la requête de récyupération des informations de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            rs.Open(strReq, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            ' No row for the code closes the recordset and throws, which the handler turns into
            ' "LoadExport n°<code> : ..." for the caller.
            If rs.EOF Then
                rs.Close()
                Throw New Exception("L'export n'existe pas dans la base de données !")
            Else
                AddLog(strLogPrefix, "Alimentation des propriétés de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                Dim myFields As ADODB.Fields = rs.Fields

                AddLog(strLogPrefix, "Alimentation des propriétés ""systèmes""", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                '   Propriétés systèmes
                '   ---------------------
                Name = myFields("Name").Value.ToString()
                FileCode = myFields("CRFileCode").Value.ToString()
                CnxName = myFields("DB").Value.ToString()
                ' The integer column is assigned straight to the enum and to later Integer fields.
                ' This relies on late-bound implicit conversion, and a NULL column value would
                ' fail here.
                CnxType = myFields("CnxType").Value

                ' IfRow becomes True for any non-zero column value, the same convention used for
                ' every flag column in this method.
                AddLog(strLogPrefix, "Alimentation des propriétés pour les paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                '   Paramètres RPT
                '   ---------------------
                IfRow = IIf(myFields("IfRow").Value <> 0, True, False)
                ' New child objects replace the ones made by the constructor and are loaded from
                ' the database, so any unsaved changes held in the previous child objects are
                ' dropped.
                ParamsRPT = New clsParamsRPT(Me.Code, cnADO)
                ParamsRPT.Load()

                ParamsRPTSQL = myFields("ParamsSQL").Value.ToString()
                '   Destinataire(s)
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés des destinataires (UserSAP et Mails externes)", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                Receivers = New clsReceivers(Me.Code, cnADO)
                Receivers.Load()

                '   Propriétés du mail
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés du mail", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                EmailSQL = myFields("EmailsSQL").Value.ToString()
                Emailer = myFields("EmailExpediteur").Value.ToString()
                MailSubject = myFields("MailSubject").Value.ToString()
                MailBody = myFields("MailBody").Value.ToString()

                MailBodyForceHTML = IIf(myFields("MailBodyForceHTML").Value <> 0, True, False)
                MailBodyEncodingHTML = IIf(myFields("MailBodyEncodingHTML").Value <> 0, True, False)

                '   Propriétés des fichiers générés
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés du fichier généré", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                ' The stored integer is converted to the format enum, and the HTML-only reads that
                ' follow depend on it.
                ExportFormatType = myFields("FileType").Value
                ExportFilePath = myFields("PathSave").Value.ToString()
                ExportFileName = myFields("NameSave").Value.ToString()

                ' Refresh settings are read only for HTML. For other formats the fields keep their
                ' current values, by default 60 and empty.
                If Me.ExportFormatType = enExportFormat.HTML Then
                    ExportHTMLRefresh = myFields("RefreshHTML").Value
                    ExportHTMLRefreshURL = myFields("RefreshHTML_URL").Value.ToString()
                End If

                '   Propriétés d'impression
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés d'impression", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                Printer = myFields("PrinterName").Value.ToString()
                NumOfPrint = myFields("NumOfPrint").Value

                '   Pièces jointes
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés des pièces jointes", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                Attachments = New clsAttachments(Me.Code, cnADO)
                Attachments.Load()
                AttachmentsSQL = myFields("AttachmentsSQL").Value.ToString()

                '   Propriétés "post export"
                '   ---------------------
                AddLog(strLogPrefix, "Alimentation des propriétés ""post export""", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                ScriptAfterSuccess = myFields("AfterScriptOnSuccess").Value.ToString()
                ScriptAfterError = myFields("AfterScriptOnError").Value.ToString()

                ErrorsLoopActive = myFields("AfterScriptErrorsLoopActive").Value <> 0
                ErrorsLoopNbMax = myFields("AfterScriptErrorsLoopNbMax").Value
                ErrorsLoopMailAlert = myFields("AfterScriptErrorsLoopMailAlert").Value.ToString()

                ' This loaded value is what Execute compares with ErrorsLoopNbMax when a run
                ' fails.
                ErrorsCounter = myFields("ErrorsCounter").Value
                myFields = Nothing
                rs.Close()
            End If
        Catch ex As Exception
            AddLog(strLogPrefix, "LoadExport n°" & Me.Code & " : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            ' Rethrown with the export code so Execute's handler and its database log show which
            ' export failed to load.
            Throw New Exception("LoadExport n°" & Me.Code & " : " & ex.Message)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Sub

    '   Mise à jour du status d'execution de l'export (en cours d'execution ou terminé avec un succès ou une erreur)
    Private Sub SetExectutingStatus(ByVal pExecuting As Boolean)
        ' Sets "IsExecuting" to 1 or 0 with a direct Execute on the connection. There is no local
        ' error handling, so a failure propagates to the caller.
        Dim strReq As String = "UPDATE ""CRExports"" SET ""IsExecuting"" = " & IIf(pExecuting = True, "1", "0") & " WHERE ""Code"" = " & Me.Code
        Me.cnADO.Execute(strReq)
    End Sub

    ''' <summary>
    ''' Changes only the database column. The increment is done in SQL ("ErrorsCounter" + 1), so it
    ''' does not depend on the in-memory ErrorsCounter.
    ''' </summary>
    Public Sub SetErrorsCounter(Optional pMode As en_SetErrorsCounterMode = en_SetErrorsCounterMode.Increment)
        Select Case pMode
            Case en_SetErrorsCounterMode.Init
                Dim strReq As String = "UPDATE ""CRExports"" SET ""ErrorsCounter"" = 0 WHERE ""Code"" = " & Me.Code
                Me.cnADO.Execute(strReq)
            Case Else

                Dim strReq As String = "UPDATE ""CRExports"" SET ""ErrorsCounter"" = ""ErrorsCounter"" + 1 WHERE ""Code"" = " & Me.Code
                Me.cnADO.Execute(strReq)
        End Select
    End Sub

    ''' <summary>
    ''' Shared, so it uses the global AdocnParams connection rather than an instance connection, and
    ''' it quotes the code as text. It compares the first column with the second: counter 10 with
    ''' maximum 10 returns True, counter 9 returns False. Rows(0) requires the export to exist.
    ''' </summary>
    Public Shared Function IsErrorsLoopBlocked(ByVal pCode As String) As Boolean
        Dim dtReq As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(AdocnParams, "SELECT ""ErrorsCounter"", ""AfterScriptErrorsLoopNbMax"" FROM ""CRExports"" WHERE ""Code"" = '" & pCode & "'", "")
        Return dtReq.Rows(0)(0) >= dtReq.Rows(0)(1)
    End Function

    '   Execute l'export
    Public Sub Execute()
        ' Runs a saved export and handles the error loop. The success path clears the executing
        ' flag and resets the error counter. The failure path logs to the database, clears the
        ' flag, increments the counter or sends the alert mail, and then always rethrows.
        Dim strLogPrefix As String = "ExecuteExport (" & Me.Code & " - " & Me.Name & ") "
        Dim strLogTypePrefix As String = "Execution de l'export n°" & Me.Code

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        '   Démarrage du chronomètre pour la mesure de la durée de l'export
        Executechrono.Start()

        '   Déclaration des variables qui seront renseignées dans la fonction executeExport et passés en paramètre
        '   pour l'insertion dnas la table des logs d'export
        Dim strLogParamsRPT As String = ""
        ' Stays empty here. The password hidden in the detailed run logs is handled inside
        ' ExecuteExport.
        Dim strLogPassword As String = ""

        Try
            If Code <> "" Then
                '   Set IsExecuting to 1
                Me.SetExectutingStatus(True)

                '   Si le nom est renseigné, l'export devra être rechargé
                If Me.Name <> "" Then
                    ' Load runs only when Name is already set. An object whose Name is still empty
                    ' runs with whatever its fields currently hold, so a caller that built it from
                    ' a code alone must set the fields first.
                    AddLog(strLogPrefix, "Chargement de l'export n°" & Me.Code, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    Me.Load()
                End If

                AddLog(strLogPrefix, "Lancement de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                ' Connects the company and runs every parameter set. Any exception from it lands
                ' in the handler that follows.
                Me.ExecuteExport()
            Else
                Throw New Exception("Vous ne pouvez pas exécuter cet export car il n'est pas enregistré dans la base de données.")
            End If

        Catch ex As Exception
            AddLog(strLogPrefix, "ExecuteExport : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            ' The export-level database log gets empty parameter and password strings. The
            ' detailed command was already logged by ExecuteExport's own handler.
            AddLogInDBParams(Code, strLogParamsRPT, ex.Message & ex.StackTrace, Me.Executechrono.ValueSeconds, cnADO, ExecMode, strLogPassword)
            ' The executing flag is cleared before the error-loop work, so it is reset even if the
            ' alert mail fails.
            Me.SetExectutingStatus(False)

            If Me.ErrorsLoopActive Then
                ' With a maximum of 10, failures while the loaded counter is 0 to 9 increment the
                ' stored counter. At 10 or more an alert is sent instead, and because only a
                ' success resets the counter, every later failure sends another alert.
                If Me.ErrorsCounter < Me.ErrorsLoopNbMax Then
                    AddLog(strLogPrefix, "Incrémentation du compteur d'erreurs de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    Me.SetErrorsCounter()
                Else

                    AddLog(strLogPrefix, "Envoi du mail d'alerte du nombre max. de tentative atteint", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   Envoyer un mail d'alerte
                    '   ------------------------
                    '   Récupération des paramétrages du serveur SMTP
                    Dim tServeurSMTP As String = GlobalGetSetting("B1-CrystalBox", "Params", "tServeurSMTP", "")
                    Dim cUseSSL As Boolean = GlobalGetSetting("B1-CrystalBox", "Params", "cUseSSL", False)
                    Dim cSMTPAuth As Boolean = GlobalGetSetting("B1-CrystalBox", "Params", "cSMTPAuth", False)
                    Dim tLoginSMTP As String = GlobalGetSetting("B1-CrystalBox", "Params", "tLoginSMTP", "")
                    Dim tPasswordSMTP As String = StrDecrypt(GlobalGetSetting("B1-CrystalBox", "Params", "tPasswordSMTP", ""), B1CrystalBox_Tools.K)
                    ' Without an alert address no mail is attempted; a warning goes to the Windows
                    ' event log instead.
                    If Me.ErrorsLoopMailAlert <> "" Then
                        '   Récupération du libellé de la tâche
                        Dim oMailTools As IXVINOR_Mail.MailTools

                        ' Finds the task name by joining the export to its file and the file to
                        ' "Tasks". Rows(0) requires that whole chain to exist.
                        Dim strNameTask As String = ADOTools.QueryToDataTable(AdocnParams, "SELECT t.""Name"" FROM ""CRExports"" e INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode"" INNER JOIN ""Tasks"" t ON t.""Code"" = f.""TaskCode"" WHERE e.""Code"" = " & Me.Code, "").Rows(0)(0)
                        ' The subject carries the company name (empty if the DI API company was
                        ' never connected), the domain and machine name, the task and the export
                        ' name. This lets one alert mailbox tell runs apart.
                        Dim strSubject As String = "[DEV][B1-CrystalBox][" & If(oComp Is Nothing, "", oComp.CompanyName) & "][" & System.Environment.UserDomainName & "\" & My.Computer.Name & "] Alerte d'erreurs sur la tâche " & strNameTask & " et son export " & Me.Name
                        Dim strMessage As String = "Le nombre d'erreurs maximum a été atteint (" & Me.ErrorsLoopNbMax.ToString() & ") pour l'export """ & Me.Name & """(n° " & Me.Code & ") avec comme dernier message d'erreur : " & vbCrLf & ex.Message

                        ' Login and password are passed only when SMTP authentication is enabled;
                        ' otherwise empty strings are sent.
                        If cSMTPAuth Then
                            oMailTools = New IXVINOR_Mail.MailTools(EmailExp, Me.ErrorsLoopMailAlert, strSubject, strMessage, tServeurSMTP, tLoginSMTP, tPasswordSMTP, False, Nothing, cUseSSL)
                        Else
                            oMailTools = New IXVINOR_Mail.MailTools(EmailExp, Me.ErrorsLoopMailAlert, strSubject, strMessage, tServeurSMTP, "", "", False, Nothing, cUseSSL)
                        End If

                        ' A failed send is only written to the event log, so the original export
                        ' error is still the one rethrown.
                        If Not oMailTools.Send(True) Then
                            System.Diagnostics.EventLog.WriteEntry("B1-CrystalBox", "B1-CrystalBox : Le mail d'alerte n'a pas pu être envoyé", System.Diagnostics.EventLogEntryType.Error)
                        End If
                    Else
                        System.Diagnostics.EventLog.WriteEntry("B1-CrystalBox", "B1-CrystalBox : L'email destinataire de l'alerte n'a pas été renseigné", System.Diagnostics.EventLogEntryType.Warning)
                    End If
                End If
            End If
            ' Always rethrows. The success-only steps that follow the Try block are therefore
            ' skipped after any failure.
            Throw New Exception("ExecuteExport : " & ex.Message)
        End Try

        '   Set IsExecuting to 0
        Me.SetExectutingStatus(False)
        ' A successful run resets the stored counter to 0, which ends any alert cycle started by
        ' earlier failures.
        Me.SetErrorsCounter(en_SetErrorsCounterMode.Init)

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Sub

    '   Execute un script dans le Recordset de la DI API avec la connection à la SBO
    Private Sub ExportAfter(ByVal pScript As String, ByRef pComp As SAPbobsCOM.Company)
        ' Runs a post-export script on the DI API company, and does nothing but log when the
        ' script is empty. If no recordset can be obtained, Service mode mails the error and stops
        ' the service, while other modes throw with the inner exception. A failing script is
        ' logged and rethrown with the script text.
        Dim strLogPrefix As String = "ExecuteExport (" & Me.Code & " - " & Me.Name & ")"
        Dim strLogTypePrefix As String = "Execution du script """ & pScript & """ pour l'export n°" & Me.Code

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

        If pScript <> "" Then
            '   Déclaration des Recordset de la connection à la SBO (DI API)
            Dim recordSetSBO As SAPbobsCOM.Recordset = Nothing

            Try
                recordSetSBO = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Catch ex As Exception
                If ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Service Then
                    AddLog(strLogPrefix, "ERREUR générant l'arrêt du service à cause de la connexion DI API : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                    Try
                        ' The mail is wrapped in its own Try so that a mail failure is only logged
                        ' and StopService still runs.
                        SendErrorMailForStopService(pScript, ex)
                    Catch except As Exception
                        AddLog(strLogPrefix, except.Message, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                    End Try
                    StopService()
                Else
                    Dim strMsg As String = "Erreur lors de la récupération du Recordset de la DI API avec le message suivant : " & ex.Message
                    AddLog(strLogPrefix, strMsg, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                    Throw New Exception(strMsg, ex)
                End If
            End Try

            Try
                '   Execution du script RPT dans le Recordset de la DI API
                If pScript <> "" Then
                    AddLogForQuery(strLogPrefix, pScript, pComp.CompanyDB)
                    ' The script goes to DoQuery as written, after the caller has resolved its
                    ' aliases.
                    recordSetSBO.DoQuery(pScript)
                End If
            Catch ex As Exception
                AddLog(strLogPrefix, "ERREUR sur ExportAfter : pScript = " & pScript & vbCrLf & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                Throw New Exception("ERREUR sur ExportAfter : pScript = " & pScript & vbCrLf & ex.Message)
            End Try
        End If

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Sub

    ''' <summary>
    ''' A Const is a static field, which is why CheckAliasExport skips static fields: this message
    ''' is never scanned or rewritten.
    ''' </summary>
    Public Const strMessageAlias As String = "Les alias du type $x ont été détectés et remplacés dans l'export car ils ne sont plus supportés dans B1-CrystalBox." & vbCrLf & vbCrLf &
                        "Ces alias sont maintenant du type $[x]." & vbCrLf &
                        "x peut maintenant être l'index (commençant par 0) ou le nom de la colonne des paramètres RPT (ou de la requête)." & vbCrLf &
                        "ex : $0 devient $[0] ou $[CardName] si la requête des paramètres RPT est équivalente à 'SELECT ""CardName"" FROM ""OCRD""'" & vbCrLf & vbCrLf &
                        "Merci de vérifier que la modification des alias a correctement été effectuée lors la sauvegarde de l'export."
    Public Shared ReadOnly Property strMessageAliasGlobal As String
        Get
            ' Turns the singular wording into the plural for warnings about several exports. Every
            ' occurrence of "l'export" in the message is replaced.
            Return strMessageAlias.Replace("l'export", "les exports")
        End Get
    End Property

    '   Vérifie la présence d'alias de type $0 ou $AAAA dans chaque champ de l'export et remplace si nécessaire par le type $[x]
    '   Retourne vrai si un alias a été remplacé et donc la nécessité d'alerter l'utilisateur, sinon retourne faux
    Public Function CheckAliasExport() As Boolean
        ' Rewrites the old $digit aliases into $[digit] in every public instance String field and
        ' returns True if anything changed. Save calls it before writing, so the rewritten values
        ' are the ones persisted.
        Dim strLogPrefix As String = "CheckAliasExport (" & Me.Code & " - " & Me.Name & ")"
        Dim strLogTypePrefix As String = "Vérification des alias $x dans le paramétrage de l'export"

        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

        Try
            Dim blnAliasChanged As Boolean = False
            '   Pour chaque propriétés publiques de type String
            For Each myField As System.Reflection.FieldInfo In Me.GetType().GetFields()
                ' GetFields without binding flags returns public fields only, so private fields
                ' such as cnADO are never touched. The IsStatic test drops the constant message.
                If myField.FieldType Is GetType(String) AndAlso Not myField.IsStatic Then
                    '   Vérification de la présence d'alias au format $0 dans le texte de la propriété
                    Dim strValue As String = myField.GetValue(Me).ToString
                    ' ToString on a field holding Nothing throws here; the handler rethrows it as
                    ' an alias-check error, which aborts the save.
                    If strValue.Contains("$") Then
                        '   Recherche de la position du caractère "$"
                        Dim i As Integer = strValue.IndexOf("$", 0)
                        ' Trace for "a $0 b $1": "$" at 2 is followed by "0", so every "$0"
                        ' becomes "$[0]" and the scan restarts at 0. "$" at 2 is now followed by
                        ' "[", so the search moves on to "$1", which becomes "$[1]". Result: "a
                        ' $[0] b $[[1]" is avoided because bracketed ones are skipped, giving "a
                        ' $[0] b $[1]". The bound keeps i + 1 inside the string, so a trailing "$"
                        ' ends the loop.
                        While i >= 0 AndAlso i < strValue.Length - 1
                            '   Si le caractère situé juste après le "$" n'est pas "[", on vérifie si c'est un chiffre
                            If strValue(i + 1).ToString <> "[" AndAlso IsNumeric(strValue(i + 1).ToString) Then
                                ' Only the one character after "$" is wrapped, and only when it is
                                ' numeric, so "$12" becomes "$[1]2" and "$Name" stays unchanged.
                                ' Replace rewrites every copy of that alias at once, and
                                ' restarting from 0 is possible because the rewritten ones are
                                ' then followed by "[".
                                Dim strAliasOLD As String = "$" & strValue(i + 1).ToString
                                strValue = strValue.Replace(strAliasOLD, "$[" & strValue(i + 1).ToString & "]")
                                blnAliasChanged = True

                                '   Recherche du prochain caractère "$"
                                i = strValue.IndexOf("$", 0)
                            Else
                                '   Recherche du prochain caractère "$"
                                i = strValue.IndexOf("$", i + 1)
                            End If
                        End While
                        '   Si la valeur de la propriété a changé pendant la recherche d'alias, on modifie la valeur de la propriété de l'objet 
                        If myField.GetValue(Me).ToString <> strValue Then
                            ' The field is written back only when its text changed.
                            ' blnAliasChanged reports whether any field changed, which drives
                            ' Save's warning.
                            myField.SetValue(Me, strValue)
                        End If
                    End If
                End If
            Next

            Return blnAliasChanged
        Catch ex As Exception
            AddLog(strLogPrefix, "Erreur lors de la vérification des alias dans l'export : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
            Throw New Exception("Erreur lors de la vérification des alias dans l'export : " & ex.Message, (ex))
        End Try
    End Function
    '   Execute l'export
    '   ----------------------------------------------------------------
    Private Sub ExecuteExport()
        ' Finds the report file, connects the DI API company, and builds a base command from the
        ' connection settings. It then runs ExecuteCmdForParams once with the fixed parameters, or
        ' once per row of ParamsRPTSQL. On failure it runs the error script, logs the partial
        ' command to the database and rethrows.
        Dim strLogPrefix As String = "ExecuteExport(" & Me.Code & " - " & Me.Name & ") "
        Dim strLogTypePrefix As String = strLogPrefix & "Execution de l'export"
        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        '   Récupération du chemin du fichier RPT
        '   --------------------------------------
        AddLog(strLogPrefix, "Récupération du fichier RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

        ' The "Name" column of "CRFiles" holds the report path. Rows(0) requires a file row for
        ' FileCode.
        Dim strReq As String = "SELECT f.""Name"" AS ""PathFile"" FROM ""CRFiles"" f WHERE f.""Code"" = " & Me.FileCode
        AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
        Dim dtFile As DataTable = ADOTools.QueryToDataTable(strReq, Me.cnADO, "CRFile")

        Dim strPathFile As String = ""
        strPathFile = dtFile.Rows(0).Item("PathFile")

        '   Path et nom du fichier de sortie
        Dim strPathExport As String = Me.ExportFilePath & "\" & Objets.CleanNomFichier(Me.ExportFileName)

        '   Ligne de commande d'impression
        Dim hParams As New Hashtable
        AddLog(strLogPrefix, "Génération de la ligne de commande", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

        ' The command begins with the report path, and every switch is appended with a leading
        ' space.
        Dim strCmd As String = strPathFile
        ' Receives the database password when one is added to the command, so the run logs can
        ' hide it.
        Dim strPassword As String = ""

        Try
            '   Avec le paramètre de conditionnement de l'export
            If Me.IfRow Then
                AddLog(strLogPrefix, " Génération ===> IfRow", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                strCmd += " /ifrow"
            End If
            '   Récupération des paramètres de connexions sur le serveur SQL et B1 du settings

            AddLog(strLogPrefix, "Récupération des paramètres de connexions", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            Dim oSettings As IXVINOR_GeneralServiceSettings.clsGeneralSetting = GetGeneralSetting()

            '   Création de la connection à la SBO (DI API)
            AddLog(strLogPrefix, "Récupération de la Company DI API", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
            ' Also stored in the shared SBOTools.SBOcomp, which changes global state seen by other
            ' code using that helper.
            Me.oComp = ConnectSBOWithCnxName(CnxName, Me.cnADO)
            LorriNo.SBOTools.SBOcomp = Me.oComp
            AddLog(strLogPrefix, "Company DI API : " & Me.oComp.CompanyDB, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)

            '   Déclaration des connexions SAP, SQL et des recordsets
            Dim recordSetSBO As SAPbobsCOM.Recordset = Me.oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Created in every mode but shown only in Job mode. The Visible checks later close it
            ' only if it is actually displayed.
            Dim oWaiter As New IXVINOR_Waiter.clsWaiter

            Try
                '   DataBase settings 
                Dim oDBSetting As IXVINOR_GeneralServiceSettings.clsGeneralSetting.DataBaseSettings = oSettings.DBItem(CnxName)
                '   Paramètres de connexion à la base de données choisie
                AddLog(strLogPrefix, "Paramètres de connexion pour le rapport", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                ' Primary: the server type picks /mode:B1H for HANA and /mode:MSSQL otherwise,
                ' then either /authwin or /setlogin plus /setpassword, then /setserver and /setdb.
                ' Remote reading compares its type with the literal "HANA", uses /mode:B1A, adds
                ' no /setdb, and fails if that connection is not activated.
                If Me.CnxType = enCnxType.Primary Then
                    If LorriNo.SBOTools.Str2ServerType(oDBSetting.P_SERVEUR_Type) = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                        strCmd += " /mode:B1H"
                    Else
                        strCmd += " /mode:MSSQL"
                    End If

                    If oDBSetting.P_SERVEUR_AuthWin Then
                        strCmd += " /authwin"
                    Else
                        strCmd += " /setlogin:" & oDBSetting.P_SERVEUR_Login
                        strPassword = oDBSetting.P_SERVEUR_Pass
                        strCmd += " /setpassword:" & strPassword
                    End If
                    strCmd += " /setserver:" & oDBSetting.P_SERVEUR_Name
                    strCmd += " /setdb:" & oDBSetting.P_SERVEUR_DB
                Else
                    '   Remote reading
                    If oDBSetting.S_SERVEUR_Activated Then
                        '   Type du server
                        If oDBSetting.S_SERVEUR_Type = "HANA" Then
                            strCmd += " /mode:B1A"
                        Else
                            strCmd += " /mode:MSSQL"
                        End If
                        If oDBSetting.S_SERVEUR_AuthWin Then
                            strCmd += " /authwin"
                        Else
                            strCmd += " /setlogin:" & oDBSetting.S_SERVEUR_Login
                            strPassword = oDBSetting.S_SERVEUR_Pass
                            strCmd += " /setpassword:" & strPassword
                        End If
                        strCmd += " /setserver:" & oDBSetting.S_SERVEUR_Name
                    Else
                        ' Aborts the run; the inner handler then runs the error script with
                        ' whatever parameters exist so far.
                        Throw New Exception("La connexion de lecture déportée de '" & oDBSetting.name & "' n'est pas activé !")
                    End If
                End If
                oDBSetting = Nothing
                '   Report de base
                Dim crReportBase As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport = Nothing

                '   Affichage du waiter
                If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                    ' The "BR" argument is passed as is to the waiter's Show.
                    oWaiter.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "BR")
                End If

                '   Si les paramètres du RPT ne sont pas renseignés par une requête SQL
                Dim strPathFileNoRecordCount As String = ""
                ' Fixed parameters: a single ExecuteCmdForParams call covers the whole export, and
                ' the report definition stays Nothing.
                If Me.ParamsRPTSQL = "" Then
                    AddLog(strLogPrefix, "Paramètres RPT Fixe", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                        oWaiter.SetMessage("Traitement en cours ..." & vbCrLf & "1 / 1")
                    End If

                    ' Reads this export's "CRParams" rows in the order the database returns them.
                    ' That order sets the indexes used in the Hashtable keys.
                    strReq = "SELECT p.* FROM ""CRParams"" p INNER JOIN ""CRExports"" e ON e.""Code"" = p.""CRExportCode"" AND e.""Code"" = " & Me.Code
                    AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                    Dim dtParams As DataTable = ADOTools.QueryToDataTable(strReq, Me.cnADO, "")

                    '   Execute l'export sur chaque enregistrement du rapport
                    '   -----------------------------------------------------
                    '   Lecture des paramètres et récupération dans la hashtable hParams
                    '   -----------------------------------------------------------------
                    Dim i As Integer = 0
                    For Each drRow As DataRow In dtParams.Rows
                        AddLog(strLogPrefix, " ===> " & drRow("Params") & " : " & drRow("ParamsValues"), IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        ' Each row adds /setparm:Name="Value" to the command and a key
                        ' "index$$$Name" to hParams. For rows (Customer, C1) and (Warehouse, 01)
                        ' the keys are "0$$$Customer" and "1$$$Warehouse". The index prefix keeps
                        ' the keys unique even when a parameter name repeats, which Hashtable.Add
                        ' would otherwise reject.
                        strCmd += " /setparm:" & drRow.Item("Params") & "=""" & drRow.Item("ParamsValues") & """"
                        hParams.Add(i.ToString + "$$$" + drRow.Item("Params").ToString(), drRow.Item("ParamsValues"))

                        ' i only feeds the key prefix; the waiter message in this mode is fixed at
                        ' "1 / 1".
                        i += 1
                    Next

                    '   Appel la fonction générique pour générer l'export pour tous les RPT et tous les record set
                    '   ----------------------------------------------------------------
                    ExecuteCmdForParams(strCmd, hParams, Nothing, crReportBase, strPathExport, strPassword)

                Else
                    AddLog(strLogPrefix, "Paramètres RPT avec une requête SQL", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    '   Récupération des paramètres du rapport
                    '   ---------------------------------------
                    AddLog(strLogPrefix, "Récupération des paramètres du rapport", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    ' In query mode the report definition is loaded once to learn its parameter
                    ' list. It is then passed to every ExecuteCmdForParams call and disposed at
                    ' the end.
                    crReportBase = ReportDef.loadreport(strPathFile)

                    Try
                        AddLogForQuery(strLogPrefix, Me.ParamsRPTSQL, Me.oComp.CompanyDB)
                        recordSetSBO.DoQuery(Me.ParamsRPTSQL)
                        ' The base command is saved here so that each row starts again from it
                        ' instead of piling up the previous row's /setparm switches.
                        strPathFileNoRecordCount = strCmd

                        '   Test si la requete des paramètres=du RPT retourne des enregistrements
                        '   ---------------------------------------------------------------------
                        Dim i As Integer = 1
                        Dim strParamValue As String = ""
                        While Not recordSetSBO.EoF
                            If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                                oWaiter.SetMessage("Traitement en cours ..." & vbCrLf & i.ToString() & " / " & recordSetSBO.RecordCount.ToString)
                            End If

                            strCmd = strPathFileNoRecordCount
                            '   Récupère la valeur du champ de la requête
                            '   ------------------------------------------
                            Dim j As Integer = 0
                            ' Report parameters are matched to query columns by position: the j-th
                            ' parameter takes the j-th column. With parameters (Customer, Date)
                            ' and a query returning CardCode and DocDate, the row gives
                            ' /setparm:Customer="..." /setparm:Date="dd/MM/yyyy". A query with
                            ' fewer columns than parameters fails on Fields.Item(j).
                            For Each strParam As String In crReportBase.Params
                                If CType(recordSetSBO.Fields.Item(j), SAPbobsCOM.Field).Type = SAPbobsCOM.BoFieldTypes.db_Date Then
                                    strParamValue = Format(CType(recordSetSBO.Fields.Item(j), SAPbobsCOM.Field).Value, "dd/MM/yyyy")
                                Else
                                    strParamValue = CType(recordSetSBO.Fields.Item(j), SAPbobsCOM.Field).Value.ToString
                                End If

                                AddLog(strLogPrefix, " ===> " & strParam & " : " & strParamValue, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                                strCmd += " /setparm:" & strParam & "=""" & strParamValue & """"
                                j = j + 1
                            Next

                            '   Appel la fonction générique pour générer l'export pour tous les RPT et tous les record set
                            '   ----------------------------------------------------------------
                            ExecuteCmdForParams(strCmd, Nothing, recordSetSBO, crReportBase, strPathExport, strPassword)

                            ' MoveNext comes after ExecuteCmdForParams because that method
                            ' resolves paths, mail text and scripts against the current row of
                            ' this same recordset.
                            recordSetSBO.MoveNext()
                            i += 1
                        End While

                        If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                            oWaiter.Close()
                        End If

                        ' Clean up
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(recordSetSBO)
                        ' The report is disposed on both the normal path and the failure path; on
                        ' failure the exception is rethrown after disposal.
                        crReportBase.Dispose()
                    Catch ex As Exception
                        crReportBase.Dispose()
                        Throw ex
                    End Try
                    '   ---------------------------------------------------------------------
                End If

                ' Closes the waiter if it is still showing after the work. The same check runs in
                ' the handler so the window never outlives the run.
                If Not oWaiter.hWaitForm Is Nothing AndAlso CType(oWaiter.hWaitForm, Windows.Forms.Form).Visible Then
                    If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                        oWaiter.Close()
                    End If
                End If
            Catch ex As Exception
                ' Any failure after the company is connected lands here. The waiter is closed, the
                ' error script runs, and a wrapped exception is thrown.
                AddLog(strLogPrefix, "Erreur lors de l'execution de l'export n°" & Me.Code & " avec le message suivant : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)

                If Not oWaiter.hWaitForm Is Nothing AndAlso CType(oWaiter.hWaitForm, Windows.Forms.Form).Visible Then
                    If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Job Then
                        oWaiter.Close()
                    End If
                End If

                '   Lancement de l'execution des scripts "post export" (qui ne doivent pas être obligatoirement SQL)
                '   ------------------------------------------------------------------------
                If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Service Then
                    AddLog(strLogPrefix, "Exécution du script d'erreur", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)
                End If

                ' "@[ERROR]" in the error script is replaced by the cleaned error message. Any
                ' $[x] aliases are then resolved against the current row of recordSetSBO when
                ' there is a parameter query, otherwise against the fixed parameters. This
                ' runs in every mode; only the log line depends on Service mode.
                If Me.ParamsRPTSQL <> "" Then
                    ' In query mode the error script sees whichever row the recordset was on when
                    ' the failure happened. In fixed mode it sees the parameters collected so far.
                    Me.ExportAfter(getReqViaParamsRPTSQL(Me.ScriptAfterError.Replace("@[ERROR]", StrClean(ex.Message)), recordSetSBO), Me.oComp)
                Else
                    Me.ExportAfter(getReqViaParamsRPT(Me.ScriptAfterError.Replace("@[ERROR]", StrClean(ex.Message)), hParams), Me.oComp)
                End If

                If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Service Then
                    AddLog(strLogPrefix, ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.UserInfo)
                End If

                ' The outer handler catches this too, logs the command built so far to the
                ' database with the password to hide, and rethrows with another prefix.
                Throw New Exception("ExecuteExport(" & Me.Name & ") : " & vbCrLf & ex.Message)
            End Try
        Catch ex As Exception
            ' strCmd holds the base command at this point, so the log shows the connection and
            ' parameter switches of the run.
            AddLogInDBParams(Code, strCmd, ex.Message & ex.StackTrace, Me.Executechrono.ValueSeconds, cnADO, ExecMode, strPassword)
            Throw New Exception("ExecuteExport : " & ex.Message)
        End Try

        AddLog(strLogPrefix, strLogTypePrefix & " : Fin", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
    End Sub
    '   Execute l'export pour chaque paramètres RPT (avec ou sans requête)
    '   ----------------------------------------------------------------
    Public Sub ExecuteCmdForParams(ByVal pCmdToComplete As String, _
                                    ByVal pHtParamsRPT As Hashtable, _
                                    ByVal pRsRPT As SAPbobsCOM.Recordset, _
                                    ByRef pReport As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport, _
                                    Optional ByVal pExportTo As String = "", _
                                    Optional ByVal pPassToHideForLogs As String = "")
        ' Handles one parameter set. Exactly one of pHtParamsRPT or pRsRPT is used, chosen by
        ' whether ParamsRPTSQL is empty. The export and mail part runs only when pExportTo is
        ' given, printing only when Printer is set, and the success script runs after both,
        ' including when the export found no rows.
        Dim strLogPrefix As String = "B1-CrystalBox : ExecuteExport(" & Me.Name & ") "
        Dim strLogTypePrefix As String = strLogPrefix & "Execution de la ligne de commande à compléter pour l'export"
        AddLog(strLogPrefix, strLogTypePrefix & " : Début", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)

        Dim strCmd As String = pCmdToComplete

        Dim dtDest As DataTable = New DataTable

        ' Both recordsets come from oComp, so ExecuteExport must have connected the company first.
        Dim rsEmails As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim rsAttachments As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strReq As String = ""

        '   Pour l'export
        '   -------------
        Try
            If pExportTo <> "" Then
                AddLog(strLogPrefix, "Paramètres d'export du fichier", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                Dim strFilePathExport As String = ""
                If Me.ParamsRPTSQL = "" Then
                    ' The export path's aliases are resolved for this parameter set before it
                    ' becomes /exportto, so each set can write its own file.
                    strFilePathExport = getStrViaParamsRPT(pExportTo, pHtParamsRPT)
                    strCmd += " /exportto:" & strFilePathExport
                Else
                    strFilePathExport = getStrViaParamsRPTSQL(pExportTo, pRsRPT)
                    strCmd += " /exportto:" & strFilePathExport
                End If

                '   Pour enregistrer les logs
                AddLog(strLogPrefix, " ===> " & strFilePathExport, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)

                '   Ajout automatique de l'extension
                AddLog(strLogPrefix, "Ajout automatique de l'extention si pas renseigné", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                ' The extension check looks only at the last path segment and ignores case. With
                ' PDF, "Report" gets ".pdf" appended to the command and "Report.PDF" is left
                ' alone. With HTML, "page.htm" is left alone because it contains ".htm". The
                ' append works because /exportto is the last switch added so far.
                Dim strNomFichier() As String = strFilePathExport.Split("\")
                Dim strExt As String = ".pdf"
                Select Case Me.ExportFormatType
                    Case enExportFormat.CSV : strExt = ".csv"
                    Case enExportFormat.Word : strExt = ".doc"
                    Case enExportFormat.Excel : strExt = ".xls"
                    Case enExportFormat.ExcelWorkBook : strExt = ".xls2"
                    Case enExportFormat.RTF : strExt = ".rtf"
                    Case enExportFormat.HTML : strExt = ".html"
                    Case Else : strExt = ".pdf"
                End Select
                If Not strNomFichier(strNomFichier.Length - 1).ToUpper.EndsWith(strExt.ToUpper) Then
                    If Me.ExportFormatType = enExportFormat.HTML Then
                        If Not strNomFichier(strNomFichier.Length - 1).ToUpper.Contains(".htm".ToUpper) Then
                            strCmd += strExt
                        End If
                    ElseIf Me.ExportFormatType = enExportFormat.ExcelWorkBook Then
                        '   EXCEPTION : si le type de fichier est ExcelWorkBook ("xls2"), le nom du fichier doit se terminer par "xls2"
                        If strNomFichier(strNomFichier.Length - 1).ToUpper.EndsWith(".xls".ToUpper) Then
                            ' The replacement applies to every ".xls" in the command text built so
                            ' far, not only to the file name: "book.xls" ends as "book.xls2".
                            strCmd = strCmd.Replace(".xls", ".xls2")
                        Else
                            strCmd += strExt
                        End If
                    Else
                        strCmd += strExt
                    End If

                End If

                Dim strMailsTo As String = ""
                Dim strMailsCC As String = ""
                Dim strMailsCCI As String = ""
                ' Fixed recipients: each "CRUsers" row sets at least one of the three mail flags,
                ' and the row's own E_Mail is used before the SAP user's address.
                If Me.EmailSQL = "" Then
                    '   Cas d'un mail SQL vide => Pour chaque Utilisateur SAP ou mail enregistré dans la liste des destinataires
                    '-----------------------------------------------------------------------------------------------------------------
                    AddLog(strLogPrefix, "Liste des mails destinataires Fixe", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    strReq = "SELECT * FROM ""CRUsers"" WHERE ""CRExportCode"" = " & Me.Code & " AND (""NotifE_Mail"" = 1 or ""NotifE_MailCC"" = 1 or ""NotifE_MailCCi"" = 1)"
                    AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                    dtDest = ADOTools.QueryToDataTable(strReq, Me.cnADO, "Emails")
                    Dim strUserSAP As String = ""
                    For Each drRowDest As DataRow In dtDest.Rows
                        ' Récuperation du user du jeu
                        strUserSAP = drRowDest("UserSAP").ToString

                        ' Si Mail renseigné, tester directement
                        If drRowDest("E_Mail").ToString <> "" Then
                            ' The flags are checked in order: To, then CC, then CCI. A row with
                            ' several flags set goes only into the first matching list.
                            AddLog(strLogPrefix, " ===> MailExterne : " & drRowDest("E_Mail"), IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            ' Si C'est un mail
                            If drRowDest("NotifE_Mail") Then
                                strMailsTo += " /mailto:" & drRowDest("E_Mail")
                                ' Si C'est un mail en CC
                            ElseIf drRowDest("NotifE_MailCC") Then
                                strMailsCC += " /mailcc:" & drRowDest("E_Mail")
                                ' Si C'est un mail en CCI
                            ElseIf drRowDest("NotifE_MailCCi") Then
                                strMailsCCI += " /mailcci:" & drRowDest("E_Mail")
                                AddLog(strLogPrefix, " ===> MailExterne : -> " & strMailsTo & strMailsCC & strMailsCCI, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            End If
                        Else
                            ' The SAP user's address is read from "OUSR" on the company database.
                            ' An unknown user throws and aborts this parameter set, while a user
                            ' with an empty address is skipped without error.
                            Dim rsUser As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Try
                                strReq = "SELECT ""E_Mail"" FROM ""OUSR"" WHERE ""USER_CODE"" = '" & StrClean(strUserSAP) & "'"
                                AddLogForQuery(strLogPrefix, strReq, oComp.CompanyDB)
                                rsUser.DoQuery(strReq)

                                If rsUser.EoF Then
                                    Throw New Exception("Email de l'utilisateur SAP '" & strUserSAP & "' n'est pas renseigné dans la fiche utilisateur!")
                                End If
                                Dim strEmailUser As String = CType(rsUser.Fields.Item("E_Mail"), SAPbobsCOM.Field).Value.ToString
                                If strEmailUser <> "" Then
                                    ' Si C'est un mail
                                    If drRowDest("NotifE_Mail") Then
                                        strMailsTo += " /mailto:" & strEmailUser
                                        ' Si C'est un mail en CC
                                    ElseIf drRowDest("NotifE_MailCC") Then
                                        strMailsCC += " /mailcc:" & strEmailUser
                                        ' Si C'est un mail en CCI
                                    ElseIf drRowDest("NotifE_MailCCi") Then
                                        strMailsCCI += " /mailcci:" & strEmailUser
                                    End If
                                    AddLog(strLogPrefix, " ===> UserSAP : " & strUserSAP & " avec " & strEmailUser & " -> " & strMailsTo & strMailsCC & strMailsCCI, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                                End If
                                ' The COM recordset is released on both the success path and the
                                ' error path before the exception is rethrown.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(rsUser)
                            Catch ex As Exception
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(rsUser)
                                Throw ex
                            End Try
                        End If
                    Next
                Else
                    '   Cas d'un mail SQL différent de vide => récupération de la liste des destinataires par le jeu de données
                    '--------------------------------------------------------------------------------------------------------
                    AddLog(strLogPrefix, "Liste des mails destinataires avec une requête SQL", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    ' The mail query's aliases are resolved against the current parameter set
                    ' before it runs on the company database.
                    If Me.ParamsRPTSQL <> "" Then
                        AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        strReq = getReqViaParamsRPTSQL(Me.EmailSQL, pRsRPT)
                    Else
                        AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        strReq = getReqViaParamsRPT(Me.EmailSQL, pHtParamsRPT)
                    End If
                    AddLogForQuery(strLogPrefix, strReq, Me.oComp.CompanyDB)
                    rsEmails.DoQuery(strReq)

                    While Not rsEmails.EoF
                        ' Si il y a 2 champs, le seconde doit contenir "CC" ou "CCi" ou ""
                        If CType(rsEmails.Fields, SAPbobsCOM.Fields).Count >= 2 Then
                            ' The second column is upper-cased, so "cc" and "CC" both mean copy
                            ' and "cci" means blind copy. Any other value, including empty, falls
                            ' to /mailto.
                            Select Case CType(rsEmails.Fields.Item(1), SAPbobsCOM.Field).Value.ToString.ToUpper
                                Case "CC"
                                    strMailsCC += " /mailcc:" & CType(rsEmails.Fields.Item(0), SAPbobsCOM.Field).Value.ToString
                                Case "CCI"
                                    strMailsCCI += " /mailcci:" & CType(rsEmails.Fields.Item(0), SAPbobsCOM.Field).Value.ToString
                                Case Else
                                    strMailsTo += " /mailto:" & CType(rsEmails.Fields.Item(0), SAPbobsCOM.Field).Value.ToString
                            End Select
                        Else
                            ' A single-column result puts every address in the To list.
                            strMailsTo += " /mailto:" & CType(rsEmails.Fields.Item(0), SAPbobsCOM.Field).Value.ToString
                        End If

                        AddLog(strLogPrefix, " ===> " & strMailsTo & strMailsCC & strMailsCCI, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        rsEmails.MoveNext()
                    End While
                End If
                ' The three lists are always appended, separated by spaces, even when some are
                ' empty.
                strCmd += strMailsTo & " " & strMailsCC & " " & strMailsCCI

                '   Forcer l'export html si toutes les informations sont sur la ligne de commande
                If Me.MailBodyForceHTML Then
                    AddLog(strLogPrefix, " ===> ForceHTML", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    strCmd += " /forcehtml"
                End If

                AddLog(strLogPrefix, "Récupération des informations du mail à envoyer", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                '   Sans la requête SQL des paramètres RPT
                If Me.ParamsRPTSQL = "" Then
                    AddLog(strLogPrefix, "Sans la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    ' Subject, body and sender are resolved for aliases from the Hashtable. The
                    ' body is wrapped in {{ }}, the delimiter pair also used for attachments, so
                    ' it can contain spaces.
                    Dim strMailSubject As String = getStrViaParamsRPT(Me.MailSubject, pHtParamsRPT)
                    AddLog(strLogPrefix, " ===> Sujet Mail : " & strMailSubject, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    strCmd += " /subject:" & strMailSubject
                    If Me.MailBody <> "" Then
                        strCmd += " /body:{{"
                        Dim strMailBody As String = ""
                        ' HTML encoding applies only when both ForceHTML and EncodingHTML are set.
                        ' Otherwise the resolved body text is passed as is.
                        If Me.MailBodyForceHTML AndAlso Me.MailBodyEncodingHTML Then
                            strMailBody = TextToHTML(getStrViaParamsRPT(Me.MailBody, pHtParamsRPT))
                            '   Si le mail n'est pas encodé en HTML, pas besoin de doubler les retours chariots ni d'encodage des balises HTML 
                            '   pour qu'elles soient merci interprétées par MS Outlook.
                        Else
                            strMailBody = getStrViaParamsRPT(Me.MailBody, pHtParamsRPT)
                        End If
                        AddLog(strLogPrefix, " ===> Message Mail : " & strMailBody, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strCmd += strMailBody & "}}"
                    End If
                    If Me.Emailer <> "" Then
                        Dim emailer As String = getStrViaParamsRPT(Me.Emailer, pHtParamsRPT)
                        AddLog(strLogPrefix, " ===> From : " & emailer, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strCmd += " /mailfrom:" & emailer
                    End If
                Else
                    '   Avec la requête SQL des paramètres RPT
                    AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    ' Same subject, body and sender handling, with aliases taken from the current
                    ' row of the parameter query.
                    Dim strMailSubject As String = getStrViaParamsRPTSQL(Me.MailSubject, pRsRPT)
                    AddLog(strLogPrefix, " ===> Sujet Mail : " & strMailSubject, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    strCmd += " /subject:" & strMailSubject
                    If Me.MailBody <> "" Then
                        strCmd += " /body:{{"
                        Dim strMailBody As String = ""
                        If Me.MailBodyForceHTML AndAlso Me.MailBodyEncodingHTML Then
                            '   Si le mail n'est pas encodé en HTML, pas besoin de doubler les retours chariots ni d'encodage des balises HTML 
                            '   pour qu'elles soient merci interprétées par MS Outlook.
                            strMailBody = TextToHTML(getStrViaParamsRPTSQL(Me.MailBody, pRsRPT))
                        Else
                            strMailBody = getStrViaParamsRPTSQL(Me.MailBody, pRsRPT)
                        End If
                        AddLog(strLogPrefix, " ===> Message Mail : " & strMailBody, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strCmd += strMailBody & "}}"
                    End If
                    If Me.Emailer <> "" Then
                        Dim emailer As String = getStrViaParamsRPTSQL(Me.Emailer, pRsRPT)
                        AddLog(strLogPrefix, " ===> From : " & emailer, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strCmd += " /mailfrom:" & emailer
                    End If
                End If

                '   Ajout des pièces jointes
                '   -------------------------------------
                If Me.AttachmentsSQL = "" Then
                    '   Cas d'une PJ Fixe
                    AddLog(strLogPrefix, "Récupération des pièces jointes Fixe", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   -------------------
                    strReq = "SELECT * FROM ""CRAttachments"" WHERE ""CRExportCode"" = " & Me.Code
                    ' Fixed attachments are the "FilePath" values of "CRAttachments". A path that
                    ' is empty or missing on disk is skipped silently, so it never aborts the
                    ' export.
                    AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                    dtDest = ADOTools.QueryToDataTable(strReq, Me.cnADO, "Attachments")
                    Dim pathAttach As String = ""
                    For Each drRowAttach As DataRow In dtDest.Rows
                        pathAttach = drRowAttach("FilePath").ToString
                        If pathAttach <> "" AndAlso IO.File.Exists(pathAttach) Then
                            AddLog(strLogPrefix, " ===> PJ Fixe : " & pathAttach, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            strCmd += " /attachment:{{" & pathAttach & "}}"
                        End If
                    Next
                Else
                    '   Cas d'une PJ SQL
                    AddLog(strLogPrefix, "Récupération des pièces jointes SQL", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   -------------------
                    strReq = ""
                    ' Attachment query aliases are resolved per parameter set, so each row can
                    ' attach its own files.
                    If Me.ParamsRPTSQL <> "" Then
                        AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        strReq = getReqViaParamsRPTSQL(Me.AttachmentsSQL, pRsRPT)
                    Else
                        AddLog(strLogPrefix, "Sans la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        strReq = getReqViaParamsRPT(Me.AttachmentsSQL, pHtParamsRPT)
                    End If
                    AddLogForQuery(strLogPrefix, strReq, Me.oComp.CompanyDB)
                    rsAttachments.DoQuery(strReq)
                    Dim pathAttach As String = ""
                    While Not rsAttachments.EoF
                        ' The first column of each row is a path, added inside {{ }} with no check
                        ' that the file exists.
                        pathAttach = CType(rsAttachments.Fields.Item(0), SAPbobsCOM.Field).Value.ToString
                        AddLog(strLogPrefix, " ===> PJ SQL : " & pathAttach, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strCmd += " /attachment:{{" & pathAttach & "}}"

                        rsAttachments.MoveNext()
                    End While
                End If


                '   Génération du fichier d'export
                '   ------------------------------
                Try
                    AddLog(strLogPrefix, "Génération du fichier d'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                    '   On n'envoi pas le nom du fichier d'export car on gère l'export dans B1-CrystalBox?
                    Dim exportStatus As B1CrystalBox_Viewer.CrystalBox_Viewer.enExportStatut
                    ' DoExport receives the finished command and the report (Nothing in fixed
                    ' mode). An aborted-with-error status throws with the viewer's last error.
                    ' NORowFound logs to the database and jumps straight to the success scripts,
                    ' skipping the HTML patch, SAP messages, export log and printing. Any other
                    ' status continues.
                    exportStatus = DoExport(strCmd, False, pReport, Nothing)
                    Select Case exportStatus
                        Case B1CrystalBox_Viewer.CrystalBox_Viewer.enExportStatut.FnctAbortedWithError
                            Dim strErrorString As String = B1CrystalBox_Viewer.CrystalBox_Viewer.LastErrorString
                            modMaster.AddLog(strErrorString, 1)
                            Throw New Exception("Erreur lors de l'export : " & strErrorString)
                        Case B1CrystalBox_Viewer.CrystalBox_Viewer.enExportStatut.NORowFound
                            AddLog(strLogPrefix, "Pas d'enregistrement pour cette exécution", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                            AddLogInDBParams(Me.Code, strCmd, "Pas d'enregistrement pour cette exécution", Executechrono.ValueSeconds, cnADO, ExecMode, pPassToHideForLogs)
                            GoTo ExecuteScriptsAfterSuccess
                    End Select
                Catch ex As Exception
                    ' Every export failure is logged with the full command, and pPassToHideForLogs
                    ' is passed so the logger can mask it, before the exception is wrapped and
                    ' rethrown.
                    AddLogInDBParams(Me.Code, strCmd, ex.Message & ex.StackTrace, Me.Executechrono.ValueSeconds, cnADO, ExecMode, pPassToHideForLogs)
                    AddLog(strLogPrefix, "DoExportRPT : " & ex.Message & ex.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Errors)
                    Throw New Exception("DoExportRPT : " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

                ' The test reads the unresolved pExportTo and is case-sensitive. A name saved
                ' without an extension, which gets ".html" only on the command line, does not
                ' trigger the patch. Example: "...\page.html" with a delay of 60 is patched.
                If (pExportTo.EndsWith(".htm") Or pExportTo.EndsWith(".html")) And Me.ExportHTMLRefresh > 0 Then
                    AddLog(strLogPrefix, "Modification de l'export HTML pour mettre le Refresh automatique", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)

                    AddLog(strLogPrefix, "Récupération du fichier après l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    Dim strHtmlFilePath As String = ""
                    If Me.ParamsRPTSQL = "" Then
                        AddLog(strLogPrefix, "Sans la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strHtmlFilePath = getStrViaParamsRPT(pExportTo, pHtParamsRPT)
                    Else
                        AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strHtmlFilePath = getStrViaParamsRPTSQL(pExportTo, pRsRPT)
                    End If
                    AddLog(strLogPrefix, " ===> " & strHtmlFilePath, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)

                    AddLog(strLogPrefix, "Vérification de l'existance du fichier exporté", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    ' If the resolved path is not on disk, the other HTML extension is tried:
                    ' ".html" becomes ".htm" and the reverse.
                    If Not IO.File.Exists(strHtmlFilePath) Then
                        If strHtmlFilePath.EndsWith(".html") Then
                            AddLog(strLogPrefix, "Replacement de l'extention : .html => .htm", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            strHtmlFilePath = strHtmlFilePath.Replace(".html", ".htm")
                        Else
                            AddLog(strLogPrefix, "Replacement de l'extention : .htm => .html", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            strHtmlFilePath = strHtmlFilePath.Replace(".htm", ".html")
                        End If
                    End If

                    AddLog(strLogPrefix, "Récupération du texte HTML du fichier généré", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    ' The whole file is read into memory, edited as text, and written back.
                    Dim strHtmlText As String = My.Computer.FileSystem.ReadAllText(strHtmlFilePath)
                    strHtmlText = strHtmlText.Replace("ï»¿", "")
                    '   Ajout d'une balise <HEAD> si elle n'existe pas
                    If Not strHtmlText.Contains("<HEAD>") Then
                        ' Runs only when no uppercase "<HEAD>" exists. "<HTML><BODY>" becomes
                        ' "<HTML>", "<HEAD>", "</HEAD>", "<BODY>" on separate lines, which gives
                        ' the later inserts a "</HEAD>" to anchor on.
                        AddLog(strLogPrefix, "Ajout de la balise <HEAD>", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strHtmlText = strHtmlText.Replace("<HTML>", "<HTML>" & vbCrLf & "<HEAD>")
                        strHtmlText = strHtmlText.Replace("<BODY", "</HEAD>" & vbCrLf & "<BODY")
                    End If
                    '   Ajout d'une balise de Refresh
                    If Me.ExportHTMLRefreshURL = "" Then
                        AddLog(strLogPrefix, "Ajout de la balise de Refresh sans URL", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        ' Inserted just before "</HEAD>"; a delay of 60 gives CONTENT="60". With a
                        ' URL the content becomes "60; URL=<url>".
                        strHtmlText = strHtmlText.Replace("</HEAD>", "<META HTTP-EQUIV=""Refresh"" CONTENT=""" & Me.ExportHTMLRefresh.ToString & """>" & vbCrLf & "</HEAD>")
                    Else
                        '   Completion de l'URL si pas renseigné de façon complète ("http://")
                        If Not Me.ExportHTMLRefreshURL.Contains("://") Then
                            ' Changes the field itself, so later parameter sets in the same run
                            ' reuse the prefixed value. They do not prefix it again, since it now
                            ' contains "://".
                            Me.ExportHTMLRefreshURL = "file:///" & Me.ExportHTMLRefreshURL
                        End If
                        AddLog(strLogPrefix, "Ajout de la balise Refresh avec l'URL " & Me.ExportHTMLRefreshURL, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        strHtmlText = strHtmlText.Replace("</HEAD>", "<META HTTP-EQUIV=""Refresh"" CONTENT=""" & Me.ExportHTMLRefresh.ToString & "; URL=" & Me.ExportHTMLRefreshURL & """>" & vbCrLf & "</HEAD>")
                    End If
                    '   Ajout de la balise CSS
                    AddLog(strLogPrefix, "Ajout de la balise CSS", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    ' A fixed style block is inserted before "</HEAD>". The META tag and the style
                    ' block both attach to the same closing tag.
                    strHtmlText = strHtmlText.Replace("</HEAD>", " <style type=""text/css"">" & vbCrLf &
                                                        ".ExternalClass {width:100%;} " & vbCrLf &
                                                        ".ExternalClass, .ExternalClass p, .ExternalClass span, .ExternalClass font, .ExternalClass td, .ExternalClass div {" & vbCrLf &
                                                        "line-height: 100%;}" & vbCrLf &
                                                        "body {-webkit-text-size-adjust:none; -ms-text-size-adjust:none;}" & vbCrLf &
                                                        "body {margin:0; padding:0;} " & vbCrLf &
                                                        "table td {border-collapse:collapse;}" & vbCrLf &
                                                        "p {margin:0; padding:0; margin-bottom:0;}" & vbCrLf &
                                                        "h1, h2, h3, h4, h5, h6 {" & vbCrLf &
                                                        "color: black;" & vbCrLf &
                                                        "line-height: 100%;" & vbCrLf &
                                                        "}" & vbCrLf &
                                                        "a, a:link {" & vbCrLf &
                                                        "color:#2A5DB0;" & vbCrLf &
                                                        "text-decoration: underline;" & vbCrLf &
                                                        "}" & vbCrLf &
                                                        "body, #body_style {" & vbCrLf &
                                                        "min-height:1000px;" & vbCrLf &
                                                        "color:#fff;" & vbCrLf &
                                                        "font-family:Arial, Helvetica, sans-serif;" & vbCrLf &
                                                        "font-size:12px;" & vbCrLf &
                                                        "}" & vbCrLf &
                                                        "@media only screen and (max-device-width: 480px) {" & vbCrLf &
                                                        "}" & vbCrLf &
                                                        "@media only screen and (min-device-width: 768px) and (max-device-width: 1024px)  {" & vbCrLf &
                                                        "}" & vbCrLf &
                                                        "</style>" & vbCrLf &
                                                        "</HEAD>")
                    AddLog(strLogPrefix, "Sauvegarde du fichier HTML", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                    ' The patched page is written back to the same path in UTF-8.
                    Objets.FileWrite(strHtmlFilePath, strHtmlText, False, False, System.Text.Encoding.UTF8)
                End If

                AddLog(strLogPrefix, "Envoi des notifications SAP", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                '   Pour notifications SAP
                '   ----------------------
                strReq = "SELECT * FROM ""CRUsers"" WHERE ""CRExportCode"" = " & Me.Code & " AND ""NotifSAP"" = 1"
                ' Users flagged "NotifSAP" get a DI API internal message carrying the generated
                ' file. No message objects are created when there are no such rows.
                AddLogForQuery(strLogPrefix, strReq, "IXVINOR_CrystalParams")
                dtDest = ADOTools.QueryToDataTable(strReq, Me.cnADO, "")

                '   Exécute s'il y a des utilisateurs SAP
                '-------------------------------------
                If dtDest.Rows.Count > 0 Then
                    ' One message object and one lookup recordset serve every recipient and are
                    ' released after the loop.
                    Dim oMessage As SAPbobsCOM.Messages = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMessages)
                    Dim recordset As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    For Each drRowDest As DataRow In dtDest.Rows
                        Dim strSubject As String = ""
                        Dim strBody As String = ""

                        If Me.ParamsRPTSQL = "" Then
                            AddLog(strLogPrefix, "Sans la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            '   Pour la récupération du sujet et du body
                            strSubject = getStrWithAlias(getStrViaParamsRPT(Me.MailSubject, pHtParamsRPT), False)
                            ' Subject and body are resolved as for the mail and then passed
                            ' through getStrWithAlias with False before being set on the message.
                            If Me.MailBody <> "" Then strBody = getStrWithAlias(getStrViaParamsRPT(Me.MailBody, pHtParamsRPT), False)
                        Else
                            AddLog(strLogPrefix, "Avec la requête SQL des paramètres RPT", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                            '   Pour la récupération du sujet et du body
                            strSubject = getStrWithAlias(getStrViaParamsRPTSQL(Me.MailSubject, pRsRPT), False)
                            If Me.MailBody <> "" Then strBody = getStrWithAlias(getStrViaParamsRPTSQL(Me.MailBody, pRsRPT), False)
                        End If

                        AddLog(strLogPrefix, "Alimentation des propriétés du message SAP", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        oMessage.Subject = strSubject
                        oMessage.MessageText = strBody
                        oMessage.Recipients.Add()
                        oMessage.Recipients.SetCurrentLine(0)
                        oMessage.Recipients.SendInternal = SAPbobsCOM.BoYesNoEnum.tYES

                        '   Destinataire
                        '--------------
                        oMessage.Recipients.UserCode = drRowDest.Item("UserSAP")

                        '   Ajout de la pièce jointe
                        '--------------------------
                        oMessage.Attachments.Add()
                        AddLog(strLogPrefix, "Récupération du fichier généré", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVeryVerbose)
                        Dim strGenFilePath As String = ""
                        If Me.ParamsRPTSQL = "" Then
                            ' The generated file path is resolved the same way as /exportto for
                            ' this parameter set.
                            strGenFilePath = getStrViaParamsRPT(pExportTo, pHtParamsRPT)
                        Else
                            strGenFilePath = getStrViaParamsRPTSQL(pExportTo, pRsRPT)
                        End If

                        ' "ATC1" is searched by the file's name and extension. The name is taken
                        ' at the same segment index as the last segment of pExportTo, then split
                        ' at the first dot, so "...\Inv_C1.pdf" gives "Inv_C1" and "pdf". The name
                        ' therefore needs a dot. If a match exists, the file is copied to
                        ' "Inv_C1_<yyyyMMddHHmm>.pdf" and that copy is attached instead.
                        AddLog(strLogPrefix, "Ajout de la pièce jointe dans le message", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                        '-----------------------------------------------
                        ' Si le fichier à déjà été exporté pour une autre occurance de la requete
                        '------------------------------------------------------------------------
                        recordset.DoQuery("SELECT * FROM ATC1 WHERE ""FileName"" = '" & StrClean(strGenFilePath.Split("\")((pExportTo.Split("\")).Length - 1).Split(".")(0)) & "' AND ""FileExt"" = '" & StrClean(strGenFilePath.Split("\")((pExportTo.Split("\")).Length - 1).Split(".")(1)) & "'")
                        If recordset.EoF Then
                            CType(oMessage.Attachments.Item(0), SAPbobsCOM.Attachment).FileName = strGenFilePath
                        Else
                            ' Définition du nouveau nom de fichier
                            Dim strNewFileName As String = System.IO.Path.GetDirectoryName(strGenFilePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(strGenFilePath) & "_" & Now.ToString("yyyyMMddHHmm") & System.IO.Path.GetExtension(strGenFilePath)
                            ' Renommage du fichier
                            System.IO.File.Copy(strGenFilePath, strNewFileName)
                            CType(oMessage.Attachments.Item(0), SAPbobsCOM.Attachment).FileName = strNewFileName
                        End If
                        '-----------------------------------------------

                        If oMessage.Add <> 0 Then
                            ' Messages.Add returns non-zero on failure; the company's last error
                            ' text is thrown, which aborts the remaining recipients.
                            Throw New Exception("ERREUR lors des notifications SAP : " & oComp.GetLastErrorDescription)
                        End If
                    Next
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oMessage)
                    oMessage = Nothing
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(recordset)
                    recordset = Nothing
                End If

                ' The success log in the export table is written only after the file, HTML patch
                ' and SAP messages are all done.
                If Me.ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Service Then
                    AddLog(strLogPrefix, "OK", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Detail)
                End If
                '   Log dans la table des exports
                AddLogInDBParams(Me.Code, strCmd, "Export effectué", Me.Executechrono.ValueSeconds, cnADO, ExecMode, pPassToHideForLogs)
            End If
            ' Printing uses pCmdToComplete directly, so the export, mail and attachment switches
            ' never reach the printer command.
            strCmd = pCmdToComplete

            '   Pour l'impression
            '   -----------------
            If Me.Printer <> "" Then
                ' The print command is the base command plus /printto and /nb. Any status other
                ' than OK throws with the viewer's last error.
                AddLog(strLogPrefix, "Lancement de l'impression de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
                If B1CrystalBox_Viewer.CrystalBox_Viewer.DoPrint(pCmdToComplete & " /printto:" & Me.Printer & " /nb:" & Me.NumOfPrint.ToString, True) <> B1CrystalBox_Viewer.CrystalBox_Viewer.enExportStatut.FnctOK Then
                    Throw New Exception("Erreur lors de l'impression : " & B1CrystalBox_Viewer.CrystalBox_Viewer.LastErrorString)
                End If
                AddLogInDBParams(Me.Code, pCmdToComplete & " /printto:" & Me.Printer & " /nb:" & Me.NumOfPrint.ToString, "Impression effectué", Me.Executechrono.ValueSeconds, cnADO, ExecMode, pPassToHideForLogs)
            End If

        Catch ex As Exception
            Try
                ' The database log is attempted in its own Try so that a logging failure cannot
                ' hide the original exception. The logged text is the print command whichever step
                ' actually failed.
                AddLogInDBParams(Me.Code, pCmdToComplete & " /printto:" & Me.Printer & " /nb:" & Me.NumOfPrint.ToString, "EXCEPTION : " & ex.Message & ex.StackTrace, Me.Executechrono.ValueSeconds, cnADO, ExecMode, pPassToHideForLogs)
            Catch
            End Try
            Throw New Exception("ERREUR : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

        If ExecMode = IXVINOR_ClassLib.Objets.enExecMode.Service Then
            AddLog(strLogPrefix, "Exécution du script de succès", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Verbose)
        End If

' Reached after a normal run and by the GoTo when the export found no rows, so the success script
' runs in both cases. Its aliases are resolved against the current parameter set.
ExecuteScriptsAfterSuccess:
        '   Lancement de l'execution des scripts "post export" (qui ne doivent pas être obligatoirement SQL)
        '   ------------------------------------------------------------------------
        AddLog(strLogPrefix, "Execution des scripts après le succès de l'export", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
        If Me.ParamsRPTSQL <> "" Then
            Me.ExportAfter(getReqViaParamsRPTSQL(Me.ScriptAfterSuccess, pRsRPT), Me.oComp)
        Else
            Me.ExportAfter(getReqViaParamsRPT(Me.ScriptAfterSuccess, pHtParamsRPT), Me.oComp)
        End If
    End Sub

End Class
