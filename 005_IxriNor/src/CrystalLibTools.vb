' Wraps the Crystal Reports engine behind the ICrystalDefinition interface: the shared init builds
' the library object and records in LogInit whether the engine could be loaded, and loadreport
' checks a path and returns a nested Report that owns one ReportDocument. Callers then set
' parameters, may redirect database connections with setLogon or setTrustedLogon, and finally
' preview, print, export or count rows before calling Dispose. The AppName and SilentMode current
' at loadreport are copied into each Report, where AppName names the log folder and SilentMode
' forbids dialog-based actions.
Imports IXVINOR_CrystalInterface
Imports System.IO
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports IXVINOR_ClassLib

''' <summary>
''' Point d'accès principale de la librairie
''' </summary>
''' <remarks></remarks>
Public Class CrystalLibTools
    Implements ICrystalDefinition

    ''' <summary>
    ''' When True, Preview throws, PrintTo refuses a confirmation request, and the flag is passed on
    ''' to the viewer's print call; the value is copied into each Report at load time, so changing
    ''' it later does not affect reports already loaded.
    ''' </summary>
    Public Property SilentMode As Boolean Implements ICrystalDefinition.SilentMode
    Private AppName As String

    ''' <summary>
    ''' Empty until init runs, then "Ok" on success or the exception message followed by its stack
    ''' trace on failure.
    ''' </summary>
    Private Shared _LogInit As String = ""

    ''' <summary>
    ''' Private, so instances can only be obtained through init, which catches any failure raised
    ''' here.
    ''' </summary>
    Private Sub New()
        SilentMode = False
        'Déclencher une instance de report pour provoquer le chargement des assembly (pour déceler tout éventuel erreur)
        Dim R As New Report
        ' The Report's field initializer has already created a ReportDocument, so a missing or
        ' broken engine installation throws before this line and init reports it.
        R.Dispose()
    End Sub

    ''' <summary>
    ''' Returns a fixed string; nothing here reads the version of the assemblies actually loaded.
    ''' </summary>
    Public Function RuntimeCrystalReportVersion() As String Implements ICrystalDefinition.RuntimeCrystalReportVersion
        'ceci dépend de la version installée sur le client
        Return "13.0.3500.0"
    End Function

    Public Shared ReadOnly Property LogInit As String
        Get
            Return _LogInit
        End Get
    End Property

    ''' <summary>
    ''' Initialisation de la library
    ''' </summary>
    ''' <param name="pAppName"></param>
    ''' <remarks></remarks>
    Public Shared Function init(pAppName As String) As CrystalLibTools
        ' Never throws to the caller: on failure it returns Nothing, and LogInit holds the reason.
        Try
            Dim [lib] As New CrystalLibTools
            [lib].AppName = pAppName
            _LogInit = "Ok"
            Return [lib]
        Catch ex As Exception
            _LogInit = ex.Message & ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The file must exist and must not start with three backslashes, otherwise a plain Exception
    ''' is thrown before any engine work is done.
    ''' </summary>
    Public Function loadreport(pfileName As String) As ICrystalDefinition.ICrystalReport Implements ICrystalDefinition.loadreport
        If Not File.Exists(pfileName) Then
            Throw New Exception("Le fichier '" & pfileName & "' n'existe pas!")
        End If

        If pfileName.StartsWith("\\\") Then
            Throw New Exception("Le chemin du fichier '" & pfileName & "' commence par '\\\' et n'est pas conforme au chemin réseau!")
        End If

        ' AppName and SilentMode are copied by value, so each report keeps the settings that were
        ' in force when it was loaded.
        Dim report As New Report With {.AppName = AppName, .SilentMode = _SilentMode}
        report.load(pfileName)

        Return report
    End Function

    Public Class Report
        Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport

        Friend AppName As String

        ''' <summary>
        ''' Created with the Report, it lives until Dispose closes it; Document exposes this same
        ''' instance rather than a copy.
        ''' </summary>
        Private report As New ReportDocument
        Friend SilentMode As Boolean
        ''' <summary>
        ''' Filled by load and keyed by parameter name; ParamType and Params read it, while
        ''' ParamValue and IsOptionalParam search report.ParameterFields directly.
        ''' </summary>
        Private ReportParams As New Dictionary(Of String, ParameterField)
        ''' <summary>
        ''' Defaults to sld1, which makes the private setLogon rewrite only connections whose server
        ''' name does not start with "DRIVER=" and skips the driver-string block entirely.
        ''' </summary>
        Private _replaceConType As ICrystalDefinition.ICrystalReport.en_ReplaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.sld1

        ''' <summary>Document Crystal du rapport, avec sa connexion et ses paramètres (export par le moteur)</summary>
        Public ReadOnly Property Document As ReportDocument
            Get
                Return report
            End Get
        End Property

        Public Sub load(pfileName As String)
            ' OpenReportByTempCopy makes the engine work on a temporary copy of the file rather
            ' than on the file itself.
            report.Load(pfileName, OpenReportMethod.OpenReportByTempCopy)
            ReportParams.Clear()
            Dim objet As ParameterField
            ' Only fields whose ReportName equals the document's Name are kept; since
            ' Dictionary.Add throws on an existing key, two kept fields with the same name would
            ' make load fail.
            For Each objet In report.ParameterFields
                If objet.ReportName = report.Name Then
                    ReportParams.Add(objet.Name, objet)
                    'Mise à jour de l'indicateur d'utilisation
                    objet.HasCurrentValue = False
                End If
            Next objet
        End Sub

        Public WriteOnly Property ParamValue(ParamName As String) As Object Implements ICrystalDefinition.ICrystalReport.ParamValue
            Set(value As Object)
                Dim Objet As ParameterField
                For Each Objet In report.ParameterFields
                    If ParamName = Objet.Name Then
                        ' A Nothing value clears the current values and marks "no value" only for
                        ' an optional prompt; for a required parameter it leaves the field
                        ' unchanged and still returns without error.
                        If value Is Nothing Then
                            If report.ParameterFields(ParamName).IsOptionalPrompt Then
                                report.ParameterFields(ParamName).CurrentValues.Clear()
                                report.ParameterFields(ParamName).CurrentValues.IsNoValue = True
                            End If
                        Else
                            report.SetParameterValue(Objet.Name, value)
                        End If
                        ' Stops at the first field whose name matches; reaching the end of the
                        ' loop means the name is unknown and an exception is thrown.
                        Return
                    End If
                Next Objet
                Throw New Exception("Aucun paramètre de nom " & ParamName)
            End Set
        End Property

        Public ReadOnly Property IsOptionalParam(ParamName As String) As Boolean Implements ICrystalDefinition.ICrystalReport.IsOptionalParam
            Get
                Dim Objet As ParameterField
                For Each Objet In report.ParameterFields
                    If ParamName = Objet.Name Then
                        Return report.ParameterFields(ParamName).IsOptionalPrompt
                    End If
                Next
                Throw New Exception("Aucun paramètre de nom " & ParamName)
            End Get
        End Property

        Public ReadOnly Property Params As Collection Implements ICrystalDefinition.ICrystalReport.Params
            Get
                Dim Retour As New Collection
                For Each CleParam As String In ReportParams.Keys
                    ' The Contains check keeps Collection.Add from throwing on a key that is
                    ' already present; each name is both the item and its key.
                    If Not Retour.Contains(CleParam) Then
                        Retour.Add(CleParam, CleParam)
                    End If
                Next
                Return Retour
            End Get
        End Property

        Public ReadOnly Property ParamType(ParamName As String) As ICrystalDefinition.ICrystalReport.en_ParamType Implements ICrystalDefinition.ICrystalReport.ParamType
            Get
                ' Looks only in ReportParams, so a name filtered out by load throws here even
                ' though ParamValue could still find it.
                If ReportParams.ContainsKey(ParamName) Then
                    Dim P As ParameterField = ReportParams(ParamName)
                    ' NumberParameter maps to en_int and both Date and DateTime map to en_date;
                    ' any other kind, such as Boolean or Currency, falls through and returns the
                    ' enum's default value.
                    Select Case P.ParameterValueType
                        Case ParameterValueKind.StringParameter
                            Return ICrystalDefinition.ICrystalReport.en_ParamType.en_string
                        Case ParameterValueKind.NumberParameter
                            Return ICrystalDefinition.ICrystalReport.en_ParamType.en_int
                        Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter
                            Return ICrystalDefinition.ICrystalReport.en_ParamType.en_date
                    End Select
                    Return Nothing
                End If
                Throw New Exception("Aucun paramètre de nom " & ParamName)
            End Get
        End Property

        ''' <summary>
        ''' Lancé la prévisualisation du rapport
        ''' </summary>
        ''' <param name="pQtCopy"></param>
        ''' <remarks></remarks>
        Public Sub Preview(Optional pQtCopy As Integer = 1) Implements ICrystalDefinition.ICrystalReport.Preview
            ' Checked before any form is created, so no window opens in silent mode.
            If (SilentMode) Then
                Throw New Exception("Impossible de prévisualiser un rapport lorsque silent mode est définit")
            End If

            Try
                Using frmCRV As New frmCRWViewer
                    frmCRV.AppName = AppName
                    frmCRV.QuantiteCopie = pQtCopy
                    ' An empty report title falls back to the report's file name for the window
                    ' caption.
                    frmCRV.Text = IIf(report.SummaryInfo.ReportTitle = "", report.FileName, report.SummaryInfo.ReportTitle)
                    frmCRV.TopMost = True
                    Try

                        frmCRV.report = report
                        ' Refreshing runs the query so that Rows.Count reflects current parameters
                        ' and logon; the viewer is shown only when there are subreports or at
                        ' least one row.
                        report.Rows.Refresh()

                        If report.Subreports.Count <> 0 Or report.Rows.Count <> 0 Then
                            frmCRV.ShowDialog()
                        Else
                            MsgBox("Aucune donnée trouvée", MsgBoxStyle.Information)
                        End If
                    Catch ex As Exception
                        ' If refreshing or counting fails, the viewer is still shown, leaving the
                        ' engine to report the problem inside the form.
                        frmCRV.ShowDialog()
                    End Try
                End Using
            Catch ex As Exception
                ' Any error, including one from the viewer itself, ends as a message box instead
                ' of propagating to the caller.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End Sub

        ''' <summary>
        ''' Permet de lancer l'impression sur une imprimante
        ''' </summary>
        ''' <param name="pPrinterName"></param>
        ''' <param name="pWithconfirmation"></param>
        ''' <param name="pNbCopy"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PrintTo(pPrinterName As String, Optional pWithconfirmation As Boolean = False, Optional pNbCopy As Integer = 1) As Boolean Implements ICrystalDefinition.ICrystalReport.PrintTo

            'contrôle de conformité des paramètres
            If pWithconfirmation AndAlso SilentMode Then
                Throw New Exception("Impossible de demander une confirmation en mode silencieux")
            End If

            ' Built the same way as in Preview but never shown as a dialog; it is used only to
            ' reach AskForPrint or PrintToPrinter.
            Dim frmCRV As New frmCRWViewer
            frmCRV.AppName = AppName
            frmCRV.QuantiteCopie = pNbCopy
            frmCRV.report = report
            frmCRV.Text = IIf(report.SummaryInfo.ReportTitle = "", report.FileName, report.SummaryInfo.ReportTitle)
            report.Rows.Refresh()
            ' Returns False without printing when the refreshed report has no subreports and no
            ' rows; otherwise True, even when the confirmation path is taken.
            If report.Subreports.Count <> 0 Or report.Rows.Count <> 0 Then
                If pWithconfirmation Then
                    frmCRV.AskForPrint(pPrinterName)
                Else
                    ' SilentMode is forwarded so the form can print without user interaction.
                    frmCRV.PrintToPrinter(pPrinterName, pNbCopy, SilentMode)
                End If
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Permet d'exporter le fichier vers un fichier
        ''' </summary>
        ''' <param name="pExportFileName">Nom du fichier à exporter</param>
        ''' <remarks></remarks>
        Public Sub ExportToFile(pExportFileName As String) Implements ICrystalDefinition.ICrystalReport.ExportToFile

            AddLog("Export du rapport """ & report.FileName & """ vers le fichier """ & pExportFileName & """", 5)
            ' The directory is everything before the last "/" or "\". A bare file name with no
            ' separator gives an empty directory, and the file is written to the current directory.
            Dim pRep As String = pExportFileName.Substring(0, Math.Max(0, pExportFileName.LastIndexOfAny("/\")))
            If pRep <> "" AndAlso Not My.Computer.FileSystem.DirectoryExists(pRep) Then My.Computer.FileSystem.CreateDirectory(pRep)
            ' The extension is whatever follows the last dot: "out\a.b.PDF" gives "PDF",
            ' lowercased to "pdf"; a name with no dot yields the whole name and ends in the error
            ' branch.
            Dim pExt As String = (pExportFileName.Split(".")(pExportFileName.Split(".").Length - 1))
            AddLog("Extension => " & pExt, 5)
            Select Case pExt.ToLower()
                Case "pdf" 'si c'est un pdf
                    AddLog("Mode PDF", 5)
                    report.ExportToDisk(ExportFormatType.PortableDocFormat, pExportFileName)

                Case "xls" 'excel
                    AddLog("Mode Excel", 5)
                    report.ExportToDisk(ExportFormatType.Excel, pExportFileName)

                Case "doc" 'word
                    AddLog("Mode Word", 5)
                    report.ExportToDisk(ExportFormatType.WordForWindows, pExportFileName)

                Case "rtf"
                    AddLog("Mode RTF", 5)
                    report.ExportToDisk(ExportFormatType.RichText, pExportFileName)

                Case "html" 'html 4.0
                    AddLog("Mode HTML 4.0", 5)
                    report.ExportToDisk(ExportFormatType.HTML40, pExportFileName)

                Case "htm" 'html3.2
                    AddLog("Mode HTML 3.2", 5)
                    report.ExportToDisk(ExportFormatType.HTML32, pExportFileName)

                Case Else
                    ' An unsupported extension is logged at level 0 and thrown, after the
                    ' directory may already have been created.
                    Dim texte As String = "L'extension """ & pExt & """ n'est pas géré pour l'export du rapport vers un fichier"
                    AddLog("ERREUR : " & texte, 0)
                    Throw New Exception(texte)
            End Select
        End Sub

        ''' <summary>
        ''' Permet de redéfinir le mode de connexion
        ''' </summary>
        ''' <param name="Server"></param>
        ''' <param name="Db"></param>
        ''' <param name="Login"></param>
        ''' <param name="pass"></param>
        ''' <param name="pMode"></param>
        ''' <remarks></remarks>
        Public Sub setLogon(Server As String, Db As String, Login As String, pass As String, Optional pMode As ICrystalDefinition.ICrystalReport.en_ModeCnx = ICrystalDefinition.ICrystalReport.en_ModeCnx.ODBC) Implements ICrystalDefinition.ICrystalReport.setLogon
            'on gère le report principal
            setLogon(report, Server, Db, Login, pass, False, pMode)

            'on gère les éventuels report imbriqués
            For i As Integer = 0 To report.Subreports.Count - 1
                ' Each subreport gets the same server, database and credentials as the main
                ' report.
                Dim r As ReportDocument = report.Subreports(i)
                setLogon(r, Server, Db, Login, pass, False, pMode)
            Next

            'si on redéfinit un utilisateur et mot de passe, il est intéressant de refaire la connexion dans le but de "charger" les données SQL par avance.
            If Login <> "" AndAlso pass <> "" Then
                Dim isNeedReLogin As Boolean = False
                For j As Integer = 0 To report.DataSourceConnections.Count - 1
                    Dim c As IConnectionInfo = report.DataSourceConnections(j) 'collection instance
                    ' One connection whose user or password differs from the requested ones is
                    ' enough to force SetDatabaseLogon on the main report and every subreport.
                    isNeedReLogin = isNeedReLogin OrElse c.UserID <> Login OrElse c.Password <> pass
                    c = Nothing
                Next

                For j As Integer = 0 To report.Subreports.Count - 1
                    For k As Integer = 0 To report.Subreports.Item(j).DataSourceConnections.Count - 1
                        Dim c As IConnectionInfo = report.Subreports.Item(j).DataSourceConnections(k)
                        isNeedReLogin = isNeedReLogin OrElse c.UserID <> Login OrElse c.Password <> pass
                        c = Nothing
                    Next
                Next

                If isNeedReLogin Then
                    report.SetDatabaseLogon(Login, pass, Server, Db)
                    For i As Integer = 0 To report.Subreports.Count - 1
                        report.Subreports.Item(i).SetDatabaseLogon(Login, pass, Server, Db)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' The parameter shadows the report field, so this routine works on whichever document it
        ''' is given, main report or subreport.
        ''' </summary>
        Private Sub setLogon(ByRef report As ReportDocument, pServer As String, Db As String, Login As String, Pass As String, ByVal UseTrusted As Boolean, pMode As ICrystalDefinition.ICrystalReport.en_ModeCnx)

            Dim Server As String = pServer

            If Server.Contains(":30013") AndAlso Server.Contains("@") Then
                ' Rewrites "name@host:30013" as "host:30013;DATABASENAME=name;", taking the part
                ' before the first "@" as the database name; both markers must be present for the
                ' rewrite.
                Server = Server.Substring(Server.IndexOf("@") + 1) & ";DATABASENAME=" & Server.Substring(0, Server.IndexOf("@")) & ";"
            End If

            ' Builds a driver connection string only in SAPHANA mode with a non-default
            ' ReplaceConType and both server and database given; the driver name depends on
            ' whether the process runs as 64-bit.
            If pMode = ICrystalDefinition.ICrystalReport.en_ModeCnx.SAPHANA AndAlso _replaceConType <> ICrystalDefinition.ICrystalReport.en_ReplaceConType.sld1 AndAlso Server <> "" AndAlso Db <> "" Then
                Dim dllName As String = ""
                If Environment.Is64BitProcess Then
                    dllName = "DRIVER={B1CRHPROXY}"
                Else
                    dllName = "DRIVER={B1CRHPROXY32}"
                End If
                Dim _connString As String = dllName & ";SERVERNODE=" & Server & ";DATABASE=" & Db
                If report.Database.Tables.Count <> 0 Then
                    For i As Integer = 0 To report.Database.Tables.Count - 1
                        report.Database.Tables.Item(i).LogOnInfo.ConnectionInfo.LogonProperties.Set("Connection String", _connString)
                    Next
                End If
                If report.DataSourceConnections.Count <> 0 Then
                    For i As Integer = 0 To report.DataSourceConnections.Count - 1
                        report.DataSourceConnections(i).LogonProperties.Set("Connection String", _connString)
                    Next
                End If
            End If

            If report.DataSourceConnections.Count <> 0 Then
                For i = 0 To report.DataSourceConnections.Count - 1
                    Dim c As IConnectionInfo = report.DataSourceConnections.Item(i) 'collection instance
                    'ceci est pour s'assurer d'utiliser la configuration voulue par l'utilisateur mais qui correspond tout de même au rapport
                    If _replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.all OrElse (_replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.opti1 And c.ServerName.ToUpper().StartsWith("DRIVER=")) OrElse (_replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.sld1 And Not c.ServerName.ToUpper().StartsWith("DRIVER=")) Then
                        ' An empty server or database argument keeps the connection's current
                        ' value, so setTrustedLogon("", "") changes only the authentication mode.
                        Dim cServer As String = If(Server = "", c.ServerName, Server)
                        Dim cDb As String = If(Db = "", c.DatabaseName, Db)
                        If UseTrusted Then
                            c.SetConnection(cServer, cDb, True)
                        Else
                            ' Login and password are applied only when both are given; otherwise
                            ' the connection is reset without integrated security.
                            If Login <> "" AndAlso Pass <> "" Then
                                'ajout seulement dans le cas de l'authentification ODBC et si oui connexion SaP il convient de redemander une autentificaiton
                                If pMode = ICrystalDefinition.ICrystalReport.en_ModeCnx.ODBC Then c.IntegratedSecurity = False
                                c.SetConnection(cServer, cDb, Login, Pass)
                            Else
                                c.SetConnection(cServer, cDb, False)
                            End If
                        End If
                    End If
                    c = Nothing
                Next i
            End If
        End Sub

        Public Sub setTrustedLogon(Server As String, Db As String, Optional IntegratedSecurity As Boolean = True) Implements ICrystalDefinition.ICrystalReport.setTrustedLogon
            ' Passes empty credentials, so the private routine takes the trusted or non-trusted
            ' branch depending on IntegratedSecurity, and no re-logon check is made.
            setLogon(report, Server, Db, "", "", IntegratedSecurity, ICrystalDefinition.ICrystalReport.en_ModeCnx.ODBC)
            'on gère les éventuels report imbriqués
            For i As Integer = 0 To report.Subreports.Count - 1
                Dim r As ReportDocument = report.Subreports(i)
                setLogon(r, Server, Db, "", "", IntegratedSecurity, ICrystalDefinition.ICrystalReport.en_ModeCnx.ODBC)
            Next
        End Sub

        Public Function getRowsCount() As Integer Implements ICrystalDefinition.ICrystalReport.getRowsCount
            ' Refreshing first runs the query, so the count follows the latest parameters and
            ' connection settings.
            report.Rows.Refresh()
            Return report.Rows.Count
        End Function

        Public Sub Dispose() Implements ICrystalDefinition.ICrystalReport.Dispose
            ' Close releases the engine's loaded document before Dispose frees the object; the
            ' Report must not be used afterwards.
            report.Close()
            report.Dispose()
        End Sub

        Public Property ReplaceConType As ICrystalDefinition.ICrystalReport.en_ReplaceConType Implements ICrystalDefinition.ICrystalReport.ReplaceConType
            Get
                Return _replaceConType
            End Get
            Set(ByVal value As ICrystalDefinition.ICrystalReport.en_ReplaceConType)
                _replaceConType = value
            End Set
        End Property
#Region "déclaration des zones de logs"
        Private Sub AddLog(pMessage As String, pLevel As Integer)
            'on vérifie que le répertoire de log existe bien: dans le cas contraire, on le crée
            Dim dirLog As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\ZalteRen\" & AppName & "\"
            If Not My.Computer.FileSystem.DirectoryExists(dirLog) Then My.Computer.FileSystem.CreateDirectory(dirLog)


            ' One file per day, named from the date as eight digits (year, month, day); each line
            ' holds a timestamp, the level (5 for trace, 0 for errors) and the message.
            Dim nomFile As String = dirLog & Format(Date.Now, "yyyyMMdd") & "_CrystalLibTools.log" ' nom du fichier
            Dim strText As String = Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & " - " & pLevel.ToString & " - " & pMessage
            Objets.FileWrite(nomFile, strText & vbCrLf, True, False, Nothing)
        End Sub
#End Region
    End Class

End Class
