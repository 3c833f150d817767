Imports System.Web
Imports System.Text
Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices.Marshal
Imports IXVINOR_ClassLib.Objets

Partial Public Class LicenseLib

    ''' <summary>
    ''' RSA public key in the form RSALoadKeys expects. The shared constructor loads it once, and
    ''' every RSAVerifySignature call in this class then checks license signatures against it.
    ''' Replacing it means licenses signed for a different key no longer verify.
    ''' </summary>
    Private Shared RSAPublicKey As String = "BgIAAACkAABSU0ExAAQAAAEAAQBxVjAqW9z4OWj49fc0kPDF7ovVWjE4GhldcLjZQlZyoOKey5rpZWeBn4Ybn5EiAiV7/JzOe6QFf5dbGV1+/PBR2pCd/oGa89JQviCPE0/4qo9j4qNSDjbkpoJ6DocwQTB84pXPK1BFR9RcxJyyUFCDwZAqe13LKxaq61614CqR1Q=="

    ' Adresse du serveur de licences, que le paramètre LorriNo\LicenseLib\BaseURL peut remplacer (serveur de test)
    Private Shared ReadOnly Property BaseURL As String
        Get
            ' The getter reads the setting on every access, so each web request picks up a changed
            ' server address without a restart.
            Return GlobalGetSetting("LorriNo", "LicenseLib", "BaseURL", "http://licenses.vendor.example/")
        End Get
    End Property
    ''' <summary>
    ''' Line separator used in two places: ImporteLicence splits the downloaded license text on it,
    ''' and IsSignatureValid joins the fields with it to rebuild the signed text. Both must use the
    ''' separator the license text was signed with, or no signature will match.
    ''' </summary>
    Private Const S As String = vbNewLine
    ''' <summary>
    ''' Line positions in the signed license text after splitting on S. The order is company,
    ''' installation number, application, user count, expiry, options. IsSignatureValid rebuilds the
    ''' text in this same order. PosCompany is never read, because the company line is only checked
    ''' through the signature.
    ''' </summary>
    Private Const PosCompany As Integer = 0
    Private Const PosInstallNr As Integer = 1
    Private Const PosLogiciel As Integer = 2
    Private Const PosNbUsers As Integer = 3
    Private Const PosExpire As Integer = 4
    Private Const PosOptions As Integer = 5

    ''' <summary>
    ''' 0 matches neither en_StorageType value and means no location chosen yet. CheckLicense sets
    ''' it from its argument, and the two ShowFrm methods supply a default. ImporteLicence saves to
    ''' the registry for any value other than Database, including 0.
    ''' </summary>
    Private Shared LicenceLocation As en_StorageType = 0
    Private Shared _AppName As String = Application.ProductName
    ''' <summary>
    ''' User field name on OUSR: the prefix plus the application name with hyphens turned to
    ''' underscores, cut to 18 characters. Example: "Lorri-No" gives "IXVINOR_LicLorri_No" (19
    ''' characters), truncated to "IXVINOR_LicLorri_N". It is computed at type initialisation from
    ''' Application.ProductName, and the AppName setter recomputes it.
    ''' </summary>
    Private Shared _ZUName_sans_U As String = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
    ''' <summary>
    ''' Column name used in SQL against OUSR; CheckInstall creates the field from the name without
    ''' the "U_" prefix.
    ''' </summary>
    Private Shared _ZUName_avec_U As String = "U_" & _ZUName_sans_U

    ''' <summary>
    ''' ForValidate is the interim status both loaders set when license data was found but not yet
    ''' checked. CheckLicense replaces it with one of the other values.
    ''' </summary>
    Enum enLicenseStatut
        Valid = 0
        Corrupted = 1
        Empty = 2
        Expired = 3
        InvalidUser = 4
        InvalidInstallNr = 5
        TooManyUsers = 6
        ForValidate = 7
    End Enum

    Public Enum en_StorageType
        Database = 1
        Registre = 2
    End Enum

    ''' <summary>
    ''' Runs once before the first use of any shared member, so the key is loaded before any
    ''' signature check.
    ''' </summary>
    Shared Sub New()
        'Modification de la clé publique lorsqu'il y a renouvellement d'une clé
        RSALoadKeys(RSAPublicKey)
    End Sub

#Region "Propriétés Private/Shared"

    Private Shared _NbUsers As Int32
    Private Shared _ExpirationDate As Date
    Private Shared _Statut As enLicenseStatut

    'Information disponible après la vérification de la signature
    Private Shared _Options As String 'Pipe separated
    Private Shared _InstallNr As String
    Private Shared _Signature As String

#End Region

#Region "Propriétés Get"
    Public Shared ReadOnly Property NbUsers() As Int32
        Get
            Return _NbUsers
        End Get
    End Property

    Public Shared ReadOnly Property ExpirationDate() As Date
        Get
            Return _ExpirationDate
        End Get
    End Property

    Public Shared ReadOnly Property Statut() As enLicenseStatut
        Get
            Return _Statut
        End Get
    End Property

    Public Shared ReadOnly Property Options() As String
        Get
            Return _Options
        End Get
    End Property

    Public Shared ReadOnly Property InstallNr() As String
        Get
            Return _InstallNr
        End Get
    End Property
#End Region

#Region "Propriétés Set"
    ''' <summary>
    ''' The setter recomputes both OUSR field names, so they always follow the current application
    ''' name. LoadFromReg and ImporteLicence assign through this property for that reason, not
    ''' through _AppName.
    ''' </summary>
    Public Shared Property AppName() As String
        Set(ByVal value As String)
            _AppName = value
            _ZUName_sans_U = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
            _ZUName_avec_U = "U_" & _ZUName_sans_U
        End Set
        Get
            Return _AppName
        End Get
    End Property
#End Region

#Region "Fonctions Shared charger"

    ''' <summary>
    ''' Reads the license row for the current application from the user table. Needs a connected
    ''' SBOcomp. Only the first row returned is used.
    ''' </summary>
    Friend Shared Sub LoadFromDB()

        Dim rsetLic As SAPbobsCOM.Recordset
        rsetLic = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        '"Name" == _Appname
        rsetLic.DoQuery("SELECT ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"" FROM ""@IXVINOR_LIC"" WHERE REPLACE(""Name"",'-','_')='" & StrClean(_AppName.Replace("-", "_"), False) & "'")

        If rsetLic.EoF Then
            _InstallNr = ""
            _NbUsers = 0
            ' Placeholder date far in the past; CheckLicense returns Empty before it reaches the
            ' expiry test.
            _ExpirationDate = New Date(1980, 1, 1)
            _Options = ""
            _Statut = enLicenseStatut.Empty
        Else
            ' Field indices follow the SELECT column order; index 0 (Name) is only used for
            ' matching.
            _InstallNr = rsetLic.Fields.Item(1).Value
            _NbUsers = rsetLic.Fields.Item(2).Value
            _ExpirationDate = rsetLic.Fields.Item(3).Value
            _Options = rsetLic.Fields.Item(4).Value
            _Signature = rsetLic.Fields.Item(5).Value
            _Statut = enLicenseStatut.ForValidate
        End If
        ReleaseComObject(rsetLic)
    End Sub

    Friend Shared Sub LoadFromReg()

        ' Reads the stored name under the current AppName key and assigns it through the property.
        ' The derived OUSR field names update, and the reads below use the possibly changed name
        ' as their registry key.
        AppName = GlobalGetSetting(AppName, "Licence", "Name", _AppName)
        _InstallNr = GlobalGetSetting(AppName, "Licence", "InstallNr", "")
        _NbUsers = GlobalGetSetting(AppName, "Licence", "NbUsers", 0)
        ' SaveInReg stores the date as text through Date2StrFr, so it is parsed back with the
        ' matching Str2DateFr. The default string goes through the same parser.
        _ExpirationDate = Str2DateFr(GlobalGetSetting(AppName, "Licence", "ExpirationDate", "01/01/1980 00:00:00"))
        _Options = GlobalGetSetting(AppName, "Licence", "Options", "")
        _Signature = GlobalGetSetting(AppName, "Licence", "Signature", "")

        ' Whether the license counts as present depends only on a non-empty stored signature; the
        ' other values may still be defaults.
        If GlobalGetSetting(AppName, "Licence", "Signature", "") = "" Then
            _Statut = enLicenseStatut.Empty
        Else
            _Statut = enLicenseStatut.ForValidate
        End If

    End Sub

#End Region

#Region "Fonctions Shared sauvegarder"

    ''' <summary>
    ''' Replaces the current application's row: delete it, then insert a new row under the next
    ''' numeric Code. Example: with existing codes 1, 2 and 5, the new row gets "6". The expiry is
    ''' written as yyyyMMdd for the date column.
    ''' </summary>
    Friend Shared Sub SaveInDb()
        Dim rsetLic As SAPbobsCOM.Recordset
        rsetLic = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Deleting first keeps one row per application, matched the same hyphen-insensitive way as
        ' LoadFromDB.
        rsetLic.DoQuery("DELETE FROM ""@IXVINOR_LIC"" WHERE REPLACE(""Name"",'-','_')='" & StrClean(_AppName.Replace("-", "_"), False) & "'")
        rsetLic.DoQuery("select MAX(CAST(""Code"" as int)) from ""@IXVINOR_LIC"" ")
        Dim MaxCode As String = "0"
        If Not rsetLic.EoF Then
            MaxCode = (rsetLic.Fields.Item(0).Value + 1).ToString()
        End If
        Dim requete As String = "INSERT INTO ""@IXVINOR_LIC"" (""Code"", ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"") " &
                                "VALUES ( '" & MaxCode & "', '" & StrClean(_AppName, False) & "', '" & StrClean(_InstallNr, False) & "', " & ValClean(_NbUsers, False, True, True) & ", '" & Format(_ExpirationDate, "yyyyMMdd") & "', '" & StrClean(_Options, False) & "', '" & StrClean(_Signature, False) & "')"
        rsetLic.DoQuery(requete)
        ReleaseComObject(rsetLic)
    End Sub

    ''' <summary>
    ''' Key names must match the ones LoadFromReg reads back.
    ''' </summary>
    Friend Shared Sub SaveInReg()
        GlobalSaveSetting(AppName, "Licence", "Name", _AppName)
        GlobalSaveSetting(AppName, "Licence", "InstallNr", _InstallNr)
        GlobalSaveSetting(AppName, "Licence", "NbUsers", _NbUsers)
        GlobalSaveSetting(AppName, "Licence", "ExpirationDate", Date2StrFr(_ExpirationDate))
        GlobalSaveSetting(AppName, "Licence", "Options", _Options)
        GlobalSaveSetting(AppName, "Licence", "Signature", _Signature)
    End Sub

#End Region

#Region "Fonctions Shared"

    ''' <summary>
    ''' Expects the license lines, a separator, then "sign=" followed by the signature. Example: "*"
    ''' &amp; S &amp; "123" &amp; S &amp; "Lorri_No" &amp; S &amp; "5" &amp; S &amp; date &amp; S
    ''' &amp; "A|B" &amp; S &amp; "sign=abc" yields signature "abc". The signed data is everything
    ''' before the separator that precedes "sign=". Fields are parsed only after the signature
    ''' verifies. The result is then saved to the location last chosen.
    ''' </summary>
    Friend Shared Sub ImporteLicence(ByVal pDataAvecSign As String)
        Dim pData As String = pDataAvecSign

        ' IndexOf returns -1 when "sign=" is missing and 0 when the text starts with it. Both
        ' cases are rejected, because there would be no data before the signature.
        If pDataAvecSign.IndexOf("sign=") < 1 Then Throw New Exception("Invalid license data")

        _Signature = pData.Substring(pData.IndexOf("sign=") + "sign=".Length)
        ' Subtracting S.Length drops the line break before "sign=", so the verified text ends with
        ' the options line exactly as it was signed.
        pData = pData.Substring(0, pData.IndexOf("sign=") - S.Length)

        If RSAVerifySignature(pData, _Signature) Then
            Dim ImporteInfo() As String = Split(pData, S)
            ' The application name comes from the license itself. Going through the property also
            ' renames the OUSR field names that later checks use.
            AppName = ImporteInfo(PosLogiciel)
            _InstallNr = ImporteInfo(PosInstallNr)
            _NbUsers = CInt(ImporteInfo(PosNbUsers))
            _ExpirationDate = Str2DateFr(ImporteInfo(PosExpire))
            _Options = ImporteInfo(PosOptions)

        Else
            Throw New Exception("Invalid license data")
        End If

        If LicenceLocation = en_StorageType.Database Then
            SaveInDb()
        Else
            SaveInReg()
        End If
    End Sub

    ''' <summary>
    ''' Runs a full CheckLicense against the location last used and reports the result in the SAP
    ''' client when one is available, else in a Windows message box. InvalidUser is reported as a
    ''' successful validation, because the license itself passed and only the per-user assignment is
    ''' missing.
    ''' </summary>
    Friend Shared Sub VerifieImport()
        Dim msg As String = ""
        Select Case CheckLicense(LicenceLocation)
            Case enLicenseStatut.Valid
                ' Without a company connection, CheckLicense skips the installation number
                ' comparison, so the message says it will happen later.
                If LicenceLocation = en_StorageType.Registre AndAlso SBOcomp Is Nothing Then
                    msg = "La licence a été correctement validée. Attention, le numéro d'installation ne pourra être vérifié que lors de la connection aux bases de données SAP."
                Else
                    msg = "La licence a été correctement validée."
                End If
            Case enLicenseStatut.InvalidUser
                msg = "La licence a été correctement validée." & vbNewLine & "Veuillez affecter la licence aux utilisateurs puis relancer " & AppName
            Case Else
                msg = "La licence n'est pas valide."
        End Select

        If msg <> "" Then
            If SBOapp IsNot Nothing Then
                SBOapp.MessageBox(msg,, "Ok", "", "")
            Else
                MsgBox(msg, , AppName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the signed text from the loaded fields, with an empty first element standing for
    ''' the company line. It tries "*" as the company first, a license valid for any company. It
    ''' then tries the given company name. The number and date must produce exactly the strings that
    ''' were signed, so Date2StrFr has to reproduce the license's date text.
    ''' </summary>
    Private Shared Function IsSignatureValid(Optional ByVal CompanyName As String = Nothing) As Boolean

        Dim strData As String = S & _InstallNr & S & _AppName & S & NbUsers.ToString & S & Date2StrFr(ExpirationDate) & S & Options
        'on ajoute une chaine dans la signature pour empêcher la substitution des fichiers aimed_IXVINOR.lic par la ligne de données des autres clients. Ça fonctionne car RSA asymétrique
        If RSAVerifySignature("*" & strData, _Signature) Then
            Return True
        Else
            If CompanyName IsNot Nothing Then
                Return RSAVerifySignature(CompanyName & strData, _Signature)
            Else
                Return False
            End If
        End If

    End Function


    ''' <summary>
    ''' Loads the license from the chosen store, then checks in order: presence, signature,
    ''' installation number, expiry, and, in database mode only, user count and the current user's
    ''' assignment. Each failing step sets _Statut, releases the recordset and returns, so later
    ''' checks never run. Database mode dereferences SBOcomp, so it needs a connection.
    ''' </summary>
    Public Shared Function CheckLicense(Optional ByVal pReadFrom As en_StorageType = en_StorageType.Database) As enLicenseStatut

        Dim rsetLic As SAPbobsCOM.Recordset
        Dim strSQL As String = ""

        AddLog("LicenseLib.CheckLicense : Vérification de la licence => START", enuLogType.Technique)

        ' Remembered so that later imports and VerifieImport use the same store.
        LicenceLocation = pReadFrom
        If SBOcomp IsNot Nothing Then
            rsetLic = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Else
            rsetLic = Nothing
        End If

        Select Case pReadFrom
            Case en_StorageType.Database
                LoadFromDB()
            Case en_StorageType.Registre
                AddLog("LicenseLib.CheckLicense : LoadFromReg() => on la charge du registre (vs database)", enuLogType.Technique)
                LoadFromReg()
        End Select

        AddLog("LicenseLib.CheckLicense : Vérification du statut de la licence", enuLogType.Technique)
        'Si la licence est VIDE son chargement est impossible
        If _Statut = enLicenseStatut.Empty Then

            AddLog("LicenseLib.CheckLicense : enLicenseStatut.Empty => Licence non trouvée", enuLogType.Technique)
            If rsetLic IsNot Nothing Then
                ReleaseComObject(rsetLic)
            End If
            Return _Statut
        End If
        ' From here until the final Valid assignment, the stored status is Empty, not ForValidate.
        ' If a later step throws, the license does not look merely pending.
        _Statut = enLicenseStatut.Empty

        AddLog("LicenseLib.CheckLicense : Statut de la licence OK", enuLogType.Technique)

        If SBOcomp IsNot Nothing Then
            ' Only used when no UI application gives the installation id directly.
            strSQL = "select  ""InstallNo""  from CINF "
        End If

        AddLog("LicenseLib.CheckLicense : Vérification de la signature de la licence => START", enuLogType.Technique)
        'Si la chargement est résussi, vérifier la signature
        If pReadFrom = en_StorageType.Database Then
            ' In database mode a signature mismatch is tolerated when the company name contains
            ' "TEST" in any case. The user only gets a warning, and the checks continue.
            If Not IsSignatureValid(SBOcomp.CompanyName) Then
                If SBOcomp.CompanyName.ToUpper.IndexOf("TEST") >= 0 Then
                    If SBOapp IsNot Nothing Then
                        SBOapp.MessageBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.",, "Ok", "", "")
                    Else
                        MsgBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.")
                    End If
                Else
                    _Statut = enLicenseStatut.Corrupted
                    If rsetLic IsNot Nothing Then
                        ReleaseComObject(rsetLic)
                    End If
                    Return _Statut
                End If
            End If
        Else
            AddLog("LicenseLib.CheckLicense : Vérification de la signature de la licence => mode de stockage registre (vs database)", enuLogType.Technique)
            Dim SigVerifie As Boolean = False
            If SBOcomp IsNot Nothing Then
                ' A company name is offered when connected, so company-specific licenses can
                ' verify. Without a connection, only "*" licenses pass.
                SigVerifie = IsSignatureValid(SBOcomp.CompanyName)
            Else
                SigVerifie = IsSignatureValid()
            End If
            If Not SigVerifie Then
                AddLog("LicenseLib.CheckLicense : Signature de la licence n'est pas valide", enuLogType.Technique)
                _Statut = enLicenseStatut.Corrupted
                If rsetLic IsNot Nothing Then
                    ReleaseComObject(rsetLic)
                End If
                Return _Statut
            End If
        End If
        AddLog("LicenseLib.CheckLicense : Signature de la licence OK", enuLogType.Technique)

        'Si la base de données n'est pas une base de test, on vérifie le numéro d'installation de la licence
        If SBOcomp IsNot Nothing AndAlso Not SBOcomp.CompanyName.ToUpper.Contains("TEST") Then

            AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : START ", enuLogType.Technique)
            Dim InstallNo As String = ""
            If SBOapp IsNot Nothing Then
                AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : SBOapp IsNot Nothing et InstallId = " & SBOapp.Company.InstallationId, enuLogType.Technique)

                ' The UI API gives the installation id directly. Otherwise it is read from CINF
                ' with the query prepared above.
                InstallNo = SBOapp.Company.InstallationId
            Else

                AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : SBOapp Is Nothing et requête = " & strSQL, enuLogType.Technique)
                rsetLic.DoQuery(strSQL)
                If Not rsetLic.EoF Then
                    AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : SBOapp Is Nothing et InstallId = " & rsetLic.Fields.Item(0).Value.ToString, enuLogType.Technique)
                    InstallNo = rsetLic.Fields.Item(0).Value
                End If
            End If


            ' If CINF returns no row, InstallNo stays "" and the check fails unless the license's
            ' number is also empty.
            If InstallNo <> _InstallNr Then
                AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : InstallId <> _InstallNr => Numéro d'installation non valide (_InstallNr = " & _InstallNr & ")", enuLogType.Technique)
                _Statut = enLicenseStatut.InvalidInstallNr
                If rsetLic IsNot Nothing Then
                    ReleaseComObject(rsetLic)
                End If
                Return _Statut
            End If
        End If
        AddLog("LicenseLib.CheckLicense : Vérification du numéro d'installation : OK ", enuLogType.Technique)

        AddLog("LicenseLib.CheckLicense : Vérification que la licence n'a pas expirée : START ", enuLogType.Technique)
        ' Expires only once the expiry moment is at least one day in the past. Example: expiry 10
        ' Jan 00:00 is still valid at 10 Jan 12:00 (limit 9 Jan 12:00) but expired at 11 Jan
        ' 00:00.
        If ExpirationDate <= Now.AddDays(-1) Then
            AddLog("LicenseLib.CheckLicense : Vérification que la licence n'a pas expirée => La licence a expirée", enuLogType.Technique)
            _Statut = enLicenseStatut.Expired
            If rsetLic IsNot Nothing Then
                ReleaseComObject(rsetLic)
            End If
            Return _Statut
        End If
        'Afficher un messagebox warning si la licence expire dans 15 jours ou moins
        If (ExpirationDate - Now).TotalDays < 15 AndAlso pReadFrom = en_StorageType.Database Then
            If SBOapp IsNot Nothing Then
                SBOapp.MessageBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours",, "Ok", "", "")
            Else
                MsgBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours")
            End If
        End If
        AddLog("LicenseLib.CheckLicense : Vérification que la licence n'a pas expirée : OK ", enuLogType.Technique)


        'Vérification du nombre d'utilisateur
        If pReadFrom = en_StorageType.Database Then

            ' Counts users whose license flag on OUSR is 'Y', leaving out SUPPORT. Example:
            ' NbUsers 5 and six flagged users gives TooManyUsers.
            rsetLic.DoQuery("SELECT Count(*) FROM OUSR WHERE """ & _ZUName_avec_U & """='Y' AND UPPER(""USER_CODE"")<>'SUPPORT' ")
            If rsetLic.Fields.Item(0).Value > NbUsers Then
                _Statut = enLicenseStatut.TooManyUsers
                If rsetLic IsNot Nothing Then
                    ReleaseComObject(rsetLic)
                End If
                Return _Statut
            End If
            'Verification si l'utilisateur possède la licence
            If SBOcomp.UserName.ToUpper = "SUPPORT" Then
            Else
                ' The connected user must be flagged 'Y' in the application's OUSR field.
                rsetLic.DoQuery("SELECT 1 FROM OUSR WHERE """ & _ZUName_avec_U & """='Y' AND ""USER_CODE""='" & StrClean(SBOcomp.UserName, False) & "'")
                If rsetLic.EoF Then
                    _Statut = enLicenseStatut.InvalidUser
                    If rsetLic IsNot Nothing Then
                        ReleaseComObject(rsetLic)
                    End If
                    Return _Statut
                End If
            End If

        End If
        AddLog("LicenseLib.CheckLicense : Vérification de la licence => OK ", enuLogType.Technique)

        _Statut = enLicenseStatut.Valid
        If rsetLic IsNot Nothing Then
            ReleaseComObject(rsetLic)
        End If
        Return _Statut
    End Function

#End Region


    ''' <summary>
    ''' Opens the SAP license form. It loads the embedded form definition, gives the form a unique
    ''' uid per call, applies saved settings, loads it into the client, fills it, and registers
    ''' event filtering for the form type. Storage defaults to Database when none was chosen. Any
    ''' error goes to the status bar instead of being thrown.
    ''' </summary>
    Public Shared Sub ShowFrmLicense()

        If LicenceLocation = 0 Then LicenceLocation = en_StorageType.Database
        Dim oDoc As New XmlDocument

        ' Static, so the counter survives between calls and each opened form gets a new uid:
        ' IXVINOR_Licence1, IXVINOR_Licence2, and so on.
        Static FormCount As Integer = 1

        Dim ItemUID As String
        Try

            ItemUID = "IXVINOR_Licence" & FormCount.ToString
            FormCount += 1
            oDoc = LoadAndCleanSRF(GetEmbeddedFile("frmLicence.srf"))
            ' Repoints the image folder path written in the form definition to the running
            ' application's folder, so item images resolve at runtime.
            oDoc.InnerXml = StrCleanInnerXML(oDoc.InnerXml.Replace("E:\Dev\Common_Library\trunk\Images\", AppPath(True)), False)
            oDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = ItemUID
            FormXMLLoadSettings(AppName, oDoc, True, False, "")
            SBOapp.LoadBatchActions(StrCleanInnerXML(oDoc.InnerXml, False))

            FrmLicense_Refresh(ItemUID)

            Dim oEventFilters As New SAPbouiCOM.EventFilters
            With oEventFilters
                .Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS).AddEx("IXVINOR_Licence")
            End With
            SBOapp.SetFilter(oEventFilters)

        Catch ex As Exception

            SetStatusBarMessage(AppName & " : ShowFrmLicense : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Windows Forms counterpart for runs without the SAP client. Storage defaults to the registry,
    ''' and the dialog is modal.
    ''' </summary>
    Public Shared Sub ShowWindowsFrmLicense()
        If LicenceLocation = 0 Then LicenceLocation = en_StorageType.Registre

        Dim frmLic As New FrmLicServ
        frmLic.FrmLicServ_Refresh()
        frmLic.ShowDialog()
    End Sub

    ''' <summary>
    ''' Creates the license table, its fields and the per-application OUSR flag field, each only
    ''' when missing. On any creation failure it throws with the DI API error text. Modif is only
    ''' ever set to True, so the caller must initialise it. It should be called after AppName is
    ''' set, because the OUSR field name derives from it.
    ''' </summary>
    Public Shared Sub CheckInstall(ByRef Modif As Boolean)

        Dim oComp As SAPbobsCOM.Company

        oComp = SBOcomp

        ' This user table is the one the queries reach as "@IXVINOR_LIC".
        If Not UDTExists("IXVINOR_Lic") Then
            Dim UserTablesMD As SAPbobsCOM.UserTablesMD
            UserTablesMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UserTablesMD.TableName = "IXVINOR_Lic"
            UserTablesMD.TableDescription = "Licences add-ons Nordvale"
            UserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If UserTablesMD.Add() <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_Lic : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserTablesMD)
            Modif = True
        End If

        If Not UDFExists("IXVINOR_Lic", "InstallNr") Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "IXVINOR_Lic"
            UserFieldsMD.Name = "InstallNr"
            UserFieldsMD.Description = "Numéro d'installation"
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserFieldsMD.Size = 30
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'InstallNr' pour la table 'IXVINOR_Lic' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If

        If Not UDFExists("IXVINOR_Lic", "NbUsers") Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "IXVINOR_Lic"
            UserFieldsMD.Name = "NbUsers"
            UserFieldsMD.Description = "Nombre d'utilisateurs"
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'NbUsers' pour la table 'IXVINOR_Lic' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If

        If Not UDFExists("IXVINOR_Lic", "Expire") Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "IXVINOR_Lic"
            UserFieldsMD.Name = "Expire"
            UserFieldsMD.Description = "Date d'expiration"
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'Expire' pour la table 'IXVINOR_Lic' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If

        If Not UDFExists("IXVINOR_Lic", "Options") Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "IXVINOR_Lic"
            UserFieldsMD.Name = "Options"
            UserFieldsMD.Description = "Options"
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'Options' pour la table 'IXVINOR_Lic' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If

        If Not UDFExists("IXVINOR_Lic", "Signature") Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "IXVINOR_Lic"
            UserFieldsMD.Name = "Signature"
            UserFieldsMD.Description = "Signature"
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ 'Signature' pour la table 'IXVINOR_Lic' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If

        ' The field name has no "U_" prefix here; the SQL in CheckLicense uses _ZUName_avec_U to
        ' address the same column.
        If Not UDFExists("OUSR", _ZUName_sans_U) Then
            Dim UserFieldsMD As SAPbobsCOM.UserFieldsMD
            UserFieldsMD = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UserFieldsMD.TableName = "OUSR"
            UserFieldsMD.Name = _ZUName_sans_U
            UserFieldsMD.Description = "Licence " & AppName
            UserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UserFieldsMD.Size = 1
            ' Only 'Y' counts as licensed in the user-count and per-user queries.
            UserFieldsMD.ValidValues.Value = "Y"
            UserFieldsMD.ValidValues.Description = "Activée"
            UserFieldsMD.ValidValues.Add()
            UserFieldsMD.ValidValues.Value = "N"
            UserFieldsMD.ValidValues.Description = "Non activée"
            If UserFieldsMD.Add() <> 0 Then Throw New Exception("Impossible de créer le champ '" & _ZUName_sans_U & "' pour la table 'OUSR' : " & oComp.GetLastErrorDescription)
            ReleaseComObject(UserFieldsMD)
            Modif = True
        End If


    End Sub

#Region "Web Communication"

    ''' <summary>
    ''' Normalises the typed number, then downloads and imports the license, which verifies and
    ''' saves it. Example: "Ab-Lo i2" is lowercased, loses hyphens and spaces, and maps i and l to 1
    ''' and o to 0, giving "ab1012".
    ''' </summary>
    Friend Shared Sub HttpGetLicense(ByVal pNumber As String)
        Try

            Dim LicNum As String = pNumber.ToLower.Replace("-", "").Replace(" ", "").Replace("i", "1").Replace("l", "1").Replace("o", "0")

            Dim request = DirectCast(WebRequest.Create(BaseURL & "data/" & LicNum), HttpWebRequest)
            request.Timeout = 10000
            Dim response = DirectCast(request.GetResponse(), HttpWebResponse)

            ' The body is decoded as ISO-8859-1 and trimmed before import, so outer whitespace
            ' does not end up in the signature.
            ImporteLicence(New IO.StreamReader(response.GetResponseStream(), Encoding.GetEncoding("iso-8859-1")).ReadToEnd.Trim)

        Catch ex As Exception
            ' A failure whose message contains "404" is reported as an unknown license number; any
            ' other failure keeps its message.
            If ex.Message.Contains("404") Then
                Throw New Exception("Numéro de licence invalide")
            Else
                Throw New Exception(ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends a license request with the e-mail, application, company name, installation id and a
    ''' Y/N demo flag. Returns True only when the trimmed response body is exactly "Ok". Needs both
    ''' SBOcomp and SBOapp.
    ''' </summary>
    Friend Shared Function SndDemande(ByVal EMail As String, Optional ByVal Demo As Boolean = False) As Boolean
        Dim URL As String = BaseURL & "reqlic.php?e=" & EMail & "&a=" & AppName & "&c=" & SBOcomp.CompanyName & "&i=" & SBOapp.Company.InstallationId & "&d="
        If Demo Then URL &= "Y" Else URL &= "N"
        Dim request = DirectCast(WebRequest.Create(URL), HttpWebRequest)
        request.Timeout = 10000
        Dim response = DirectCast(request.GetResponse(), HttpWebResponse)
        Dim Stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
        Dim Resultat As String = Stream.ReadToEnd.Trim
        Return Resultat = "Ok"
    End Function
    ''' <summary>
    ''' Pour les services windows, le company name et le companyId sont inconnus. Donc on envoie une licence pas AppServer
    ''' </summary>
    ''' <param name="EMail"></param>
    ''' <param name="installationId"></param>
    ''' <param name="Demo"></param>
    ''' <returns></returns>
    Friend Shared Function SndServiceDemande(ByVal EMail As String, ByVal installationId As String, Optional ByVal Demo As Boolean = False) As Boolean
        ' "*" as the company asks for the company-independent form that IsSignatureValid tries
        ' first.
        Dim URL As String = BaseURL & "reqlic.php?e=" & EMail & "&a=" & AppName & "&c=*&i=" & installationId & "&d="
        If Demo Then URL &= "Y" Else URL &= "N"
        Dim request = DirectCast(WebRequest.Create(URL), HttpWebRequest)
        request.Timeout = 10000
        Dim response = DirectCast(request.GetResponse(), HttpWebResponse)
        Dim Stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
        Dim Resultat As String = Stream.ReadToEnd.Trim
        Return Resultat = "Ok"
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Handles events only after SAP has processed them (BeforeAction False). Clicks are routed by
    ''' item uid. Clicking item "2" or closing the form calls Application.Exit, which ends the
    ''' add-on process.
    ''' </summary>
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        If pEvent.BeforeAction = False Then
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then

                If pEvent.ItemUID = "bActiver" Then
                    bValider_Click(pFormUID)
                End If
                If pEvent.ItemUID = "bParcourir" Then
                    bParcourir_Click(pFormUID)
                End If
                If pEvent.ItemUID = "bImporter" Then
                    bImporter_Click(pFormUID)
                End If
                If pEvent.ItemUID = "bDemande" Then
                    bDemande_Click(pFormUID)
                End If
                If pEvent.ItemUID = "bDemo" Then
                    bDemo_Click(pFormUID)
                End If

                If pEvent.ItemUID = "2" Then
                    Application.Exit()
                End If
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                Application.Exit()
            End If
        End If
    End Sub

#End Region
End Class
