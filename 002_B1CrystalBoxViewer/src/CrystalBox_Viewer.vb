Imports IXVINOR_ClassLib
Imports IXVINOR_CrystalInterface

''' <summary>
''' Moteur de B1-CrystalBox : prévisualise, exporte, envoie par email et imprime un rapport Crystal
''' décrit par une ligne de commande du type
''' "C:\Rapports\Etat.rpt /ifrow /mode:B1H /setlogin:x /setpassword:y /setserver:s /setdb:d
''' /setparm:Nom="valeur" /exportto:C:\Export\Etat.pdf /mailto:a@b.fr /subject:Sujet /body:{{Texte}}
''' /mailfrom:c@d.fr /attachment:{{C:\PJ.pdf}} /forcehtml /printto:Imprimante /nb:2".
''' Les fonctions rendent un enExportStatut ; le texte de la dernière erreur est dans LastErrorString.
''' </summary>
Public Class CrystalBox_Viewer

    Public Enum enRunMode
        ''' <summary>Ouverture d'un rapport à l'écran depuis le menu</summary>
        modePreview
        ''' <summary>Programme lancé avec son menu</summary>
        modeStandalone
        ''' <summary>Aucune fenêtre (service, planification)</summary>
        Silent
    End Enum

    Public Enum enExportStatut
        FnctOK
        WarningError
        FnctAbortedWithError
        ''' <summary>/ifrow est demandé et le rapport ne rend aucune ligne : rien n'est exporté</summary>
        NORowFound
    End Enum

    ''' <summary>Levé quand la fenêtre de prévisualisation ouverte par DoPreview est fermée</summary>
    Public Shared Event Preview_Ended()

    Public Shared AppName As String = ""
    ''' <summary>Clé de chiffrement des mots de passe enregistrés dans les paramètres</summary>
    Public Shared K As String = ""
    Public Shared LastErrorString As String = ""

    Private Shared _RunMode As enRunMode = enRunMode.modeStandalone
    Private Shared CrystalTools As ICrystalDefinition = Nothing

    ''' <summary>Commutateurs reconnus dans une ligne de commande</summary>
    Private Shared ReadOnly Switches() As String = {"ifrow", "mode", "authwin", "setlogin", "setpassword", "setserver", "setdb", "setparm", "exportto", "mailto", "mailcc", "mailcci", "subject", "body", "mailfrom", "attachment", "forcehtml", "printto", "nb"}

    ''' <summary>
    ''' Prépare le moteur pour le mode d'exécution. La librairie Crystal n'est chargée qu'une fois
    ''' par processus ; pReload en charge une nouvelle.
    ''' </summary>
    Public Shared Sub Init(ByVal pRunMode As enRunMode, ByVal pReload As Boolean)
        _RunMode = pRunMode
        If CrystalTools Is Nothing OrElse pReload Then
            CrystalTools = IXVINOR_CrystalTools.Tools.getCrystalTools(AppName)
        End If
        ' Silent mode forbids every window of the library (preview, print confirmation).
        If CrystalTools IsNot Nothing Then CrystalTools.SilentMode = (_RunMode = enRunMode.Silent)
    End Sub

#Region "Ligne de commande"

    ''' <summary>
    ''' Ligne de commande décomposée par ParseCommand
    ''' </summary>
    Public Class clsCommand
        Public ReportFile As String = ""
        Public IfRow As Boolean = False
        Public Mode As String = ""
        Public AuthWin As Boolean = False
        Public Login As String = ""
        Public Password As String = ""
        Public Server As String = ""
        Public DB As String = ""
        ''' <summary>Paramètres du rapport dans l'ordre de la commande</summary>
        Public Params As New List(Of KeyValuePair(Of String, String))
        Public ExportTo As String = ""
        Public MailTo As New List(Of String)
        Public MailCC As New List(Of String)
        Public MailCCi As New List(Of String)
        Public Subject As String = ""
        Public Body As String = ""
        Public MailFrom As String = ""
        Public Attachments As New List(Of String)
        Public ForceHTML As Boolean = False
        Public PrintTo As String = ""
        Public NbCopies As Integer = 1
    End Class

    ''' <summary>
    ''' Découpe la commande sur chaque " /commutateur" connu. Le texte entre {{ et }} (corps,
    ''' pièce jointe) et la valeur entre guillemets d'un /setparm:Nom="valeur" sont pris tels quels,
    ''' même s'ils contiennent " /". Ce qui précède le premier commutateur est le fichier RPT.
    ''' </summary>
    Public Shared Function ParseCommand(ByVal pCmd As String) As clsCommand
        Dim cmd As New clsCommand
        Dim parts As New List(Of String)
        Dim iStart As Integer = 0
        Dim i As Integer = 0
        If pCmd Is Nothing Then pCmd = ""

        While i < pCmd.Length
            If String.CompareOrdinal(pCmd, i, "{{", 0, 2) = 0 Then
                Dim iEnd As Integer = pCmd.IndexOf("}}", i + 2)
                i = If(iEnd < 0, pCmd.Length, iEnd + 2)
            ElseIf pCmd(i) = """"c AndAlso i > 0 AndAlso pCmd(i - 1) = "="c Then
                Dim iEnd As Integer = pCmd.IndexOf(""""c, i + 1)
                i = If(iEnd < 0, pCmd.Length, iEnd + 1)
            ElseIf pCmd(i) = " "c AndAlso SwitchAt(pCmd, i + 1) <> "" Then
                parts.Add(pCmd.Substring(iStart, i - iStart))
                iStart = i + 1
                i += 1
            Else
                i += 1
            End If
        End While
        parts.Add(pCmd.Substring(iStart))

        For Each part As String In parts
            Dim sSwitch As String = SwitchAt(part, 0)
            If sSwitch = "" Then
                ' Only the text before the first switch can be the report file.
                If cmd.ReportFile = "" Then cmd.ReportFile = part.Trim
                Continue For
            End If
            Dim sValue As String = If(part.Length > sSwitch.Length + 1 AndAlso part(sSwitch.Length + 1) = ":"c, part.Substring(sSwitch.Length + 2).Trim, "")
            Select Case sSwitch
                Case "ifrow" : cmd.IfRow = True
                Case "authwin" : cmd.AuthWin = True
                Case "forcehtml" : cmd.ForceHTML = True
                Case "mode" : cmd.Mode = sValue.ToUpper
                Case "setlogin" : cmd.Login = sValue
                Case "setpassword" : cmd.Password = sValue
                Case "setserver" : cmd.Server = sValue
                Case "setdb" : cmd.DB = sValue
                Case "setparm"
                    Dim iEqual As Integer = sValue.IndexOf("="c)
                    If iEqual > 0 Then
                        cmd.Params.Add(New KeyValuePair(Of String, String)(sValue.Substring(0, iEqual), Unwrap(sValue.Substring(iEqual + 1), """", """")))
                    End If
                Case "exportto" : cmd.ExportTo = sValue
                Case "mailto" : If sValue <> "" Then cmd.MailTo.Add(sValue)
                Case "mailcc" : If sValue <> "" Then cmd.MailCC.Add(sValue)
                Case "mailcci" : If sValue <> "" Then cmd.MailCCi.Add(sValue)
                Case "subject" : cmd.Subject = sValue
                Case "body" : cmd.Body = Unwrap(sValue, "{{", "}}")
                Case "mailfrom" : cmd.MailFrom = sValue
                Case "attachment" : If sValue <> "" Then cmd.Attachments.Add(Unwrap(sValue, "{{", "}}"))
                Case "printto" : cmd.PrintTo = sValue
                Case "nb" : cmd.NbCopies = If(IsNumeric(sValue) AndAlso CInt(sValue) > 0, CInt(sValue), 1)
            End Select
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Nom du commutateur qui commence en pPos ("/nom:" ou "/nom" suivi d'un espace ou de la fin),
    ''' ou "" s'il n'y en a pas.
    ''' </summary>
    Private Shared Function SwitchAt(ByVal pText As String, ByVal pPos As Integer) As String
        If pPos >= pText.Length OrElse pText(pPos) <> "/"c Then Return ""
        Dim iEnd As Integer = pPos + 1
        While iEnd < pText.Length AndAlso Char.IsLetter(pText(iEnd))
            iEnd += 1
        End While
        If iEnd < pText.Length AndAlso pText(iEnd) <> ":"c AndAlso pText(iEnd) <> " "c Then Return ""
        Dim sName As String = pText.Substring(pPos + 1, iEnd - pPos - 1).ToLower
        Return If(Array.IndexOf(Switches, sName) >= 0, sName, "")
    End Function

    Private Shared Function Unwrap(ByVal pValue As String, ByVal pOpen As String, ByVal pClose As String) As String
        If pValue.StartsWith(pOpen) AndAlso pValue.EndsWith(pClose) AndAlso pValue.Length >= pOpen.Length + pClose.Length Then
            Return pValue.Substring(pOpen.Length, pValue.Length - pOpen.Length - pClose.Length)
        End If
        Return pValue
    End Function

#End Region

#Region "Fonctions du moteur"

    ''' <summary>
    ''' Ouvre le rapport à l'écran avec la connexion et les paramètres de la commande. Une erreur
    ''' rend WarningError (texte dans LastErrorString) ; Preview_Ended est levé à la fermeture de
    ''' la fenêtre.
    ''' </summary>
    Public Shared Function DoPreview(ByVal pFile As String, ByVal pCmd As String) As enExportStatut
        LastErrorString = ""
        Try
            Dim cmd As clsCommand = ParseCommand(pCmd)
            ResolveLogon(cmd, clsParams.load())
            Dim report As ICrystalDefinition.ICrystalReport = GetCrystalTools(Nothing).loadreport(pFile)
            Try
                ApplyCommand(report, cmd)
                If cmd.IfRow AndAlso report.getRowsCount() = 0 Then Return enExportStatut.NORowFound
                report.Preview(cmd.NbCopies)
            Finally
                report.Dispose()
            End Try
        Catch ex As Exception
            LastErrorString = ex.Message
            Return enExportStatut.WarningError
        End Try
        RaiseEvent Preview_Ended()
        Return enExportStatut.FnctOK
    End Function

    ''' <summary>
    ''' Exporte le rapport de la commande dans le fichier /exportto (format donné par son
    ''' extension) puis l'envoie aux destinataires /mailto, /mailcc, /mailcci avec les /attachment.
    ''' Sans /exportto, le rapport est envoyé dans le format par défaut des paramètres.
    ''' </summary>
    ''' <param name="pCloseReport">Libère pReport après l'export (un rapport chargé ici l'est toujours)</param>
    ''' <param name="pReport">Rapport déjà chargé à réutiliser, ou Nothing pour charger celui de la commande</param>
    ''' <param name="pCrystalTools">Librairie Crystal à utiliser, ou Nothing pour celle d'Init</param>
    Public Shared Function DoExport(ByVal pCmd As String, ByVal pCloseReport As Boolean, ByRef pReport As ICrystalDefinition.ICrystalReport, ByVal pCrystalTools As ICrystalDefinition) As enExportStatut
        LastErrorString = ""
        Try
            Dim cmd As clsCommand = ParseCommand(pCmd)
            Dim params As clsParams = clsParams.load()
            ResolveLogon(cmd, params)
            Dim report As ICrystalDefinition.ICrystalReport = pReport
            If report Is Nothing Then report = GetCrystalTools(pCrystalTools).loadreport(cmd.ReportFile)
            Try
                ApplyCommand(report, cmd)
                If cmd.IfRow AndAlso report.getRowsCount() = 0 Then Return enExportStatut.NORowFound

                Dim bMail As Boolean = cmd.MailTo.Count + cmd.MailCC.Count + cmd.MailCCi.Count > 0
                Dim sFile As String = cmd.ExportTo
                If sFile = "" AndAlso bMail Then
                    sFile = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileNameWithoutExtension(cmd.ReportFile) & params.Mail_FormatExtension)
                End If
                If sFile <> "" Then sFile = ExportReport(report, sFile)
                If bMail Then SendMail(cmd, params, sFile)
            Finally
                If report IsNot pReport OrElse pCloseReport Then report.Dispose()
                If pCloseReport Then pReport = Nothing
            End Try
            Return enExportStatut.FnctOK
        Catch ex As Exception
            LastErrorString = ex.Message
            Return enExportStatut.FnctAbortedWithError
        End Try
    End Function

    ''' <summary>
    ''' Imprime le rapport de la commande sur /printto en /nb exemplaires.
    ''' </summary>
    ''' <param name="pSilent">Imprime sans demander de confirmation</param>
    Public Shared Function DoPrint(ByVal pCmd As String, ByVal pSilent As Boolean) As enExportStatut
        LastErrorString = ""
        Try
            Dim cmd As clsCommand = ParseCommand(pCmd)
            ResolveLogon(cmd, clsParams.load())
            Dim report As ICrystalDefinition.ICrystalReport = GetCrystalTools(Nothing).loadreport(cmd.ReportFile)
            Try
                ApplyCommand(report, cmd)
                ' PrintTo prints nothing and returns False when the report has no row.
                If Not report.PrintTo(cmd.PrintTo, Not pSilent, cmd.NbCopies) Then Return enExportStatut.NORowFound
            Finally
                report.Dispose()
            End Try
            Return enExportStatut.FnctOK
        Catch ex As Exception
            LastErrorString = ex.Message
            Return enExportStatut.FnctAbortedWithError
        End Try
    End Function

    Private Shared Function GetCrystalTools(ByVal pCrystalTools As ICrystalDefinition) As ICrystalDefinition
        If pCrystalTools IsNot Nothing Then Return pCrystalTools
        If CrystalTools Is Nothing Then Init(_RunMode, False)
        If CrystalTools Is Nothing Then Throw New Exception("Aucun runtime crystal report installé. Contacter votre intégrateur SAP Business One")
        Return CrystalTools
    End Function

    ''' <summary>
    ''' Sans connexion dans la commande, celle des paramètres est prise quand ils remplacent la
    ''' connexion des états ; sans /mode, le mode par défaut des paramètres.
    ''' </summary>
    Private Shared Sub ResolveLogon(ByVal pCmd As clsCommand, ByVal pParams As clsParams)
        If pCmd.Server = "" AndAlso pCmd.Login = "" AndAlso Not pCmd.AuthWin AndAlso pParams.Cnx_ReplaceLogin Then
            pCmd.Server = pParams.Cnx_Server
            pCmd.DB = pParams.Cnx_Base
            pCmd.AuthWin = pParams.Cnx_AuthWin
            pCmd.Login = pParams.Cnx_Login
            pCmd.Password = pParams.Cnx_Password()
        End If
        If pCmd.Mode = "" Then pCmd.Mode = pParams.DefaultMode
    End Sub

    ''' <summary>
    ''' Applique au rapport la connexion puis les valeurs des paramètres de la commande.
    ''' </summary>
    Private Shared Sub ApplyCommand(ByVal pReport As ICrystalDefinition.ICrystalReport, ByVal pCmd As clsCommand)
        If pCmd.AuthWin Then
            pReport.setTrustedLogon(pCmd.Server, pCmd.DB)
        ElseIf pCmd.Login <> "" OrElse pCmd.Server <> "" Then
            ' B1H : connexion SAP HANA de SAP Business One ; MSSQL et B1A (lecture déportée) : ODBC
            pReport.setLogon(pCmd.Server, pCmd.DB, pCmd.Login, pCmd.Password, If(pCmd.Mode = "B1H", ICrystalDefinition.ICrystalReport.en_ModeCnx.SAPHANA, ICrystalDefinition.ICrystalReport.en_ModeCnx.ODBC))
        End If
        For Each param As KeyValuePair(Of String, String) In pCmd.Params
            pReport.ParamValue(param.Key) = TypedValue(pReport, param.Key, param.Value)
        Next
    End Sub

    ''' <summary>
    ''' Valeur texte de la commande convertie dans le type du paramètre ; une valeur vide d'un
    ''' paramètre optionnel donne Nothing (pas de valeur). Les dates sont au format jj/mm/aaaa.
    ''' </summary>
    Private Shared Function TypedValue(ByVal pReport As ICrystalDefinition.ICrystalReport, ByVal pName As String, ByVal pValue As String) As Object
        If pValue = "" AndAlso pReport.IsOptionalParam(pName) Then Return Nothing
        Select Case pReport.ParamType(pName)
            Case ICrystalDefinition.ICrystalReport.en_ParamType.en_int
                Return CDbl(pValue)
            Case ICrystalDefinition.ICrystalReport.en_ParamType.en_date
                Dim dValue As Date
                If Date.TryParseExact(pValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dValue) Then Return dValue
                Return CDate(pValue)
            Case Else
                Return pValue
        End Select
    End Function

    ''' <summary>
    ''' Écrit le fichier dans le format de son extension et rend son chemin. Le classeur Excel
    ''' (".xls2") est écrit en ".xlsx" ; lui et le CSV sont produits directement par le moteur
    ''' Crystal, la librairie ne sachant écrire que pdf, doc, xls, rtf, html et htm.
    ''' </summary>
    Private Shared Function ExportReport(ByVal pReport As ICrystalDefinition.ICrystalReport, ByVal pFile As String) As String
        Select Case IO.Path.GetExtension(pFile).ToLower
            Case ".xls2"
                pFile = pFile.Substring(0, pFile.Length - 5) & ".xlsx"
                ExportWithEngine(pReport, pFile, CrystalDecisions.Shared.ExportFormatType.ExcelWorkbook)
            Case ".csv"
                ExportWithEngine(pReport, pFile, CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues)
            Case Else
                pReport.ExportToFile(pFile)
        End Select
        Return pFile
    End Function

    ''' <summary>
    ''' Le moteur exporte le document du rapport IxriNor, qui porte déjà la connexion de la commande
    ''' (rapport et sous-rapports, /authwin, mode B1H) et ses paramètres.
    ''' </summary>
    Private Shared Sub ExportWithEngine(ByVal pReport As ICrystalDefinition.ICrystalReport, ByVal pFile As String, ByVal pFormat As CrystalDecisions.Shared.ExportFormatType)
        Dim sDir As String = IO.Path.GetDirectoryName(pFile)
        If sDir <> "" AndAlso Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)
        DirectCast(pReport, IxriNor.CrystalLibTools.Report).Document.ExportToDisk(pFormat, pFile)
    End Sub

    ''' <summary>
    ''' Envoie le fichier exporté et les pièces jointes avec le serveur SMTP des paramètres.
    ''' L'expéditeur est /mailfrom, sinon celui des paramètres ; /forcehtml envoie le corps en HTML.
    ''' </summary>
    Private Shared Sub SendMail(ByVal pCmd As clsCommand, ByVal pParams As clsParams, ByVal pFile As String)
        Dim files As New List(Of String)
        If pFile <> "" Then files.Add(pFile)
        files.AddRange(pCmd.Attachments)
        Dim sFrom As String = If(pCmd.MailFrom <> "", pCmd.MailFrom, pParams.Mail_Expediteur)
        Dim Mail As IXVINOR_Mail.MailTools
        If pParams.Mail_AuthSMTP Then
            Mail = New IXVINOR_Mail.MailTools(sFrom, String.Join(";", pCmd.MailTo), pCmd.Subject, pCmd.Body, pParams.Mail_ServeurSMTP, pParams.Mail_LoginSMTP, pParams.Mail_PasswordSMTP(), pCmd.ForceHTML, files, pParams.Mail_UseSSL)
        Else
            Mail = New IXVINOR_Mail.MailTools(sFrom, String.Join(";", pCmd.MailTo), pCmd.Subject, pCmd.Body, pParams.Mail_ServeurSMTP, "", "", pCmd.ForceHTML, files, pParams.Mail_UseSSL)
        End If
        Mail.CC = String.Join(";", pCmd.MailCC)
        Mail.CCi = String.Join(";", pCmd.MailCCi)
        If Not Mail.Send(True) Then
            Throw New Exception("Erreur lors de l'envoi de l'email : " & Mail.LastErrorString)
        End If
    End Sub

#End Region

#Region "Paramètres"

    ''' <summary>
    ''' Paramètres du moteur enregistrés par frmParams (section "Params" des réglages de AppName) :
    ''' connexion de remplacement des états, mode par défaut, serveur SMTP et format d'envoi.
    ''' Les mots de passe y sont chiffrés avec K.
    ''' </summary>
    Public Class clsParams
        Public Cnx_ReplaceLogin As Boolean = False
        Public Cnx_Server As String = ""
        Public Cnx_Login As String = ""
        Private _Cnx_Password As String = ""
        Public Cnx_Base As String = ""
        Public Cnx_AuthWin As Boolean = False
        Public DefaultMode As String = "MSSQL"

        Public Mail_ServeurSMTP As String = ""
        Public Mail_UseSSL As Boolean = False
        Public Mail_AuthSMTP As Boolean = False
        Public Mail_LoginSMTP As String = ""
        Private _Mail_PasswordSMTP As String = ""
        Public Mail_Expediteur As String = ""
        ''' <summary>Libellé du format d'envoi par défaut, tel que dans la liste de frmParams</summary>
        Public Mail_Format As String = "PDF"

        ''' <summary>Mot de passe SMTP déchiffré</summary>
        Public Function Mail_PasswordSMTP() As String
            Return Objets.StrDecrypt(_Mail_PasswordSMTP, K, False)
        End Function

        ''' <summary>Mot de passe de la connexion de remplacement déchiffré</summary>
        Public Function Cnx_Password() As String
            Return Objets.StrDecrypt(_Cnx_Password, K, False)
        End Function

        ''' <summary>Extension de fichier du format d'envoi par défaut (voir le format ".xls2" de DoExport)</summary>
        Public ReadOnly Property Mail_FormatExtension As String
            Get
                Select Case Mail_Format
                    Case "HTML 4.0" : Return ".html"
                    Case "HTML 3.2" : Return ".htm"
                    Case "Word" : Return ".doc"
                    Case "Excel" : Return ".xls"
                    Case "Excel Workbook" : Return ".xls2"
                    Case "RTF" : Return ".rtf"
                    Case Else : Return ".pdf"
                End Select
            End Get
        End Property

        ''' <summary>Lit les paramètres enregistrés (valeurs par défaut pour ceux qui manquent)</summary>
        Public Shared Function load() As clsParams
            Dim params As New clsParams
            With params
                .Cnx_ReplaceLogin = CBool(Objets.GlobalGetSetting(AppName, "Params", "cReplaceLogin", False, Nothing))
                .Cnx_Server = CStr(Objets.GlobalGetSetting(AppName, "Params", "tServer", "", Nothing))
                .Cnx_Login = CStr(Objets.GlobalGetSetting(AppName, "Params", "tLogin", "", Nothing))
                ._Cnx_Password = CStr(Objets.GlobalGetSetting(AppName, "Params", "tPassword", Objets.StrCrypt("", K), Nothing))
                .Cnx_Base = CStr(Objets.GlobalGetSetting(AppName, "Params", "tBase", "", Nothing))
                .Cnx_AuthWin = CBool(Objets.GlobalGetSetting(AppName, "Params", "cAuthWin", False, Nothing))
                .DefaultMode = CStr(Objets.GlobalGetSetting(AppName, "Params", "cDefaultMode", "MSSQL", Nothing))
                .Mail_ServeurSMTP = CStr(Objets.GlobalGetSetting(AppName, "Params", "tServeurSMTP", "", Nothing))
                .Mail_UseSSL = CBool(Objets.GlobalGetSetting(AppName, "Params", "cUseSSL", False, Nothing))
                .Mail_AuthSMTP = CBool(Objets.GlobalGetSetting(AppName, "Params", "cSMTPAuth", False, Nothing))
                .Mail_LoginSMTP = CStr(Objets.GlobalGetSetting(AppName, "Params", "tLoginSMTP", "", Nothing))
                ._Mail_PasswordSMTP = CStr(Objets.GlobalGetSetting(AppName, "Params", "tPasswordSMTP", Objets.StrCrypt("", K), Nothing))
                .Mail_Expediteur = CStr(Objets.GlobalGetSetting(AppName, "Params", "tExpediteur", "", Nothing))
                .Mail_Format = CStr(Objets.GlobalGetSetting(AppName, "Params", "cFormatMail", "PDF", Nothing))
            End With
            Return params
        End Function
    End Class

#End Region

End Class
