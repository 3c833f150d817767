Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32
Imports Xunit
Imports LorriNo
Imports IXVINOR_ClassLib

' LorriNo's licence (S18), ecotax (S19) and document monitor (S20) on the UI and DI stand-ins and the
' licence server stand-in. SBOTools and the client are one per process: same collection and
' company (lorrino_ui) as the other LorriNo tests.
<Collection("LorriNo")>
Public Class LorriNoLicenceEcotaxTests

    ''' <summary>
    ''' Name used both as the registry key and as the licence's own name.
    ''' </summary>
    Private Const App As String = "LorriNoTest"

    ''' <summary>
    ''' SBOTools and the client are shared across the whole collection, so the connection is made
    ''' only once. A failed Connect throws with SBOTools' last error text.
    ''' </summary>
    Private Shared Sub Connecte()
        If SBOTools.SBOapp IsNot Nothing Then Exit Sub
        Environment.SetEnvironmentVariable("SBO_DBUSERNAME", "postgres")
        Environment.SetEnvironmentVariable("SBO_DBPASSWORD", "postgres")
        SAPbouiCOM.SboGuiApi.Server = "127.0.0.1" : SAPbouiCOM.SboGuiApi.CompanyDB = "lorrino_ui" : SAPbouiCOM.SboGuiApi.UserName = "manager"
        If Not SBOTools.Connect("0030002C0030") Then Throw New Exception(SBOTools.LastErrorString)
        SBOTools.SQLLogin = "postgres" : SBOTools.SQLPassword = "postgres"
    End Sub

    ''' <summary>Licence fields as the registry storage keeps them, with pSignature as signature (none: no licence).</summary>
    Private Shared Sub EnregistreLicence(Optional pSignature As String = "")
        Connecte()
        ' The key tree is removed, without error if it is missing, so each test starts with no
        ' stored licence. With an empty signature, the method stops there.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\" & App, False)
        LicenseLib.AppName = App
        If pSignature = "" Then Exit Sub
        ' Six fields are written under section Licence: the current company's installation number,
        ' five users, an expiry one year ahead and one option. Only the signature is then left to
        ' make the check fail.
        For Each kv In {({"Name", App}), ({"InstallNr", SBOTools.SBOapp.Company.InstallationId}), ({"NbUsers", "5"}), ({"ExpirationDate", Objets.Date2StrFr(Now.Date.AddYears(1))}),
                        ({"Options", "READING_CONN"}), ({"Signature", pSignature})}
            Objets.GlobalSaveSetting(App, "Licence", kv(0), kv(1))
        Next
    End Sub

    <Fact>
    Public Sub Licence_NoLicence_IsEmpty()
        EnregistreLicence()
        Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
    End Sub

    ''' <summary>A stored licence whose signature is not the product's is refused.</summary>
    <Fact>
    Public Sub Licence_SignatureNotTheProducts_IsCorrupted()
        ' A well-formed Base64 value that is not the product's signature gives Corrupted rather
        ' than Empty.
        EnregistreLicence(Convert.ToBase64String(Encoding.UTF8.GetBytes("signature inventée")))
        Assert.Equal(LicenseLib.enLicenseStatut.Corrupted, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
    End Sub

    ''' <summary>The SAP licence form: activation and requests end in the server's refusal.</summary>
    <Fact>
    Public Sub LicenceForm_ActivationAndRequests_RefusedByServer()
        Connecte()
        ' A free port is found by binding to port 0 and then releasing it. The licence server then
        ' runs on that port in a background thread, which ends with the test process.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Dim iPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Dim t As New Threading.Thread(Sub() LicenceServer.Server.Main({"http://127.0.0.1:" & iPort & "/"})) With {.IsBackground = True}
        t.Start()
        ' The base URL is saved where LicenseLib reads it, so its requests go to that local
        ' server.
        Objets.GlobalSaveSetting("LorriNo", "LicenseLib", "BaseURL", "http://127.0.0.1:" & iPort & "/")
        EnregistreLicence()
        LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre)
        Dim oApp = SBOTools.SBOapp
        ' The event filter is taken before the form opens and set back at the end.
        Dim oFiltre = oApp.GetFilter()
        LicenseLib.ShowFrmLicense()
        Dim oForm As SAPbouiCOM.Form = oApp.Forms.ActiveForm
        Assert.Equal("IXVINOR_Licence", oForm.TypeEx)
        Assert.Equal("Licence absente", oForm.Items.Item("tStatut").Specific.Caption)
        ' Fills in an edit item, sends a click to a button, and returns the last message box text.
        Dim clic = Function(pEdit As String, pValeur As String, pBouton As String) As String
                       oForm.Items.Item(pEdit).Specific.Value = pValeur
                       oApp.SendItemEvent(oForm.UniqueID, pBouton, SAPbouiCOM.BoEventTypes.et_CLICK)
                       Return oApp.LastMessageBoxText
                   End Function
        Assert.Equal("Numéro de licence invalide", clic("tLicNumber", "ABCD", "bActiver"))
        ' Cleared so that the second expected text must come from the second click and cannot be
        ' left over from the first.
        oApp.LastMessageBoxText = ""
        Assert.Equal("Numéro de licence invalide", clic("tLicNumber", "ABCD-EFGH-IJKL-MNOP-QRST-UVWX-YZ23-4567", "bActiver"))
        ' The request ends in the server's error message, while the malformed demo address is
        ' refused with its own message.
        Assert.Equal("Une erreur s'est produite lors de la demande.", clic("tEmailDmd", "a@test.fr", "bDemande"))
        Assert.Equal("Adresse email incorrecte.", clic("tEMailDemo", "pas-une-adresse", "bDemo"))
        ' None of these clicks changes the licence status.
        Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.Statut)
        oApp.SetFilter(oFiltre)
    End Sub

    ''' <summary>Answers the install's message boxes: no clipboard, then OK.</summary>
    Private Shared Function Repondeur() As Windows.Forms.Timer
        ' Forms already answered are remembered, so a form still open on the next tick is not
        ' clicked twice. BeginInvoke posts the click so the tick returns first. Disposing the
        ' timer through Using stops the answers.
        Dim oFaits As New HashSet(Of Form)
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal AndAlso Not oFaits.Contains(x)).ToList()
                                   Dim b As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = "Non" OrElse x.Text = "OK")
                                   If b IsNot Nothing Then oFaits.Add(f) : f.BeginInvoke(New Action(AddressOf b.PerformClick))
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub Ecotaxe_Install_ThenPricesByWeightAndCapacity()
        Connecte()
        ' CINF gets a row if it is empty, and its version is set before the install runs.
        If SBOTools.GetSelect("SELECT COUNT(*) FROM ""CINF""") = "0" Then SBOTools.SQLExec("INSERT INTO ""CINF"" (""InstallNo"") VALUES ('')")
        SBOTools.SQLExec("UPDATE ""CINF"" SET ""Version"" = 930000")
        Dim sDir As String = IO.Path.GetDirectoryName(GetType(LorriNoLicenceEcotaxTests).Assembly.Location)
        SBOTools.ADO.VerifCnx()
        SBOTools.CheckInstall(IO.Path.Combine(sDir, "Ecotaxe", "Ecotaxes.o1umd"), False, False, False, False)
        clsEcotaxe.CheckInstallUDO()
        clsEcotaxe.CheckInstallUMD(2)
        ' The SQL install step runs while the message boxes are answered automatically.
        Using Repondeur()
            clsEcotaxe.CheckInstallSQL(SBOTools.ADO.ADOcnSBO)
        End Using
        clsEcotaxe.CheckInstallFMS()
        Assert.Equal(clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO, clsEcotaxe.GetEcotaxeManagementInCompany(SBOTools.SBOcomp))

        ' Fret 901 by weight on the ship-to country, 902 by capacity on the bill-to country, both in FR.
        For Each sReq As String In {
            "DELETE FROM ""OEXD"" WHERE ""ExpnsCode"" IN (901, 902)", "DELETE FROM ""@OPT1_ECOTAXEP"" WHERE ""Code"" LIKE 'LNT%'",
            "DELETE FROM ""@OPT1_ECOTAXE"" WHERE ""Code"" LIKE 'LNT%'", "DELETE FROM ""@OPT1_ECOTAXEL"" WHERE ""Code"" LIKE 'LNT%'", "DELETE FROM ""OITM"" WHERE ""ItemCode"" LIKE 'LNT%'",
            "INSERT INTO ""OEXD"" (""ExpnsCode"", ""ExpnsName"", ""U_OPT1_EcoAddress"", ""U_OPT1_EcoTypeCalc"") VALUES (901, 'LNT DEEE', 'S', 'P'), (902, 'LNT Copie', 'B', 'C')",
            "INSERT INTO ""@OPT1_ECOTAXEP"" (""Code"", ""Name"", ""U_FretSAP"", ""U_Pays"") VALUES ('LNT1', 'LNT1', 901, 'FR'), ('LNT2', 'LNT2', 902, 'FR')",
            "INSERT INTO ""@OPT1_ECOTAXE"" (""Code"", ""Name"", ""U_ExpnsCode"") VALUES ('LNTW', 'Au kg', 901), ('LNTC', 'Au Go', 902)",
            "INSERT INTO ""@OPT1_ECOTAXEL"" (""Code"", ""LineId"", ""U_TypePrix"", ""U_MontantS"", ""U_DateDeb"") VALUES ('LNTW', 1, 'Variable', 0.2, NULL), ('LNTW', 2, 'Variable', 0.3, '2030-01-01'), ('LNTC', 1, 'Variable', 0.1, NULL)",
            "INSERT INTO ""OITM"" (""ItemCode"", ""BWeight1"", ""U_OPT1_Ecotaxe1"") VALUES ('LNTFRIGO', 40, 'LNTW')",
            "INSERT INTO ""OITM"" (""ItemCode"", ""U_OPT1_CAP_STOCKAGE"", ""U_OPT1_Ecotaxe2"") VALUES ('LNTCLE', 64, 'LNTC')"}
            ' The company is shared and never dropped, so rows from an earlier run are deleted
            ' before the inserts.
            SBOTools.SQLExec(sReq)
        Next
        Dim d As New Date(2025, 3, 1)
        ' Worked numbers: weight 40 at 0.2 gives 8.0 per unit and 24.0 for quantity 3. Capacity 64
        ' at 0.1 gives 6.4. After the second line's start date the rate is 0.3, giving 12.0. With
        ' the True flag the price is 0.
        Assert.Equal(8.0, clsEcotaxe.GetUnitPrice("LNTFRIGO", 1, d, "FR", "BE", False, 17), 6)
        Assert.Equal(24.0, clsEcotaxe.GetAmount("LNTFRIGO", 1, d, "FR", "BE", False, 3, 17), 6)
        Assert.Equal(6.4, clsEcotaxe.GetUnitPrice("LNTCLE", 2, d, "BE", "FR", False, 17), 6)
        Assert.Equal(12.0, clsEcotaxe.GetUnitPrice("LNTFRIGO", 1, New Date(2030, 6, 1), "FR", "BE", False, 17), 6)
        Assert.Equal(0.0, clsEcotaxe.GetUnitPrice("LNTFRIGO", 1, d, "FR", "BE", True, 17))
        ' The first country is the ship-to one and the second the bill-to one. Freight 901, set on
        ' ship-to, applies when FR comes first and gives 0 when FR comes second. The key's ecotax
        ' is in U_OPT1_Ecotaxe2, and its freight line number is 2.
        Assert.Equal(901, clsEcotaxe.GetFretCode("LNTFRIGO", 1, "FR", "BE", False, 17))
        Assert.Equal(0, clsEcotaxe.GetFretCode("LNTFRIGO", 1, "BE", "FR", False, 17))
        Assert.Equal(2, clsEcotaxe.GetFretLineNum("LNTCLE", 902))
    End Sub

    <Fact>
    Public Sub DocMonitor_SeesAnotherProcessOpenDocument()
        Connecte()
        clsDocMonitor.AppName = "LNTDevis"
        clsDocMonitor.Init(SBOTools.SBOapp, clsDocMonitor.en_TypeAction.Informe, clsDocMonitor.en_TypeAction.Bloque, 1)
        ' One process is kept alive by sleep; the other has already exited when the rows are
        ' written. Each row holds one of their process IDs on this machine.
        Using oAutre As Process = Process.Start("sleep", "30"), oFini As Process = Process.Start("true")
            oFini.WaitForExit()
            SBOTools.SQLExec("DELETE FROM ""@IXVINOR_DOCOUVERTS"" WHERE ""U_AppName"" = 'LNTDevis'")
            For Each p In {({"LNT1", oAutre.Id.ToString, "4242"}), ({"LNT2", oFini.Id.ToString, "4243"})}
                SBOTools.SQLExec("INSERT INTO ""@IXVINOR_DOCOUVERTS"" (""Code"", ""Name"", ""U_AppName"", ""U_HostName"", ""U_ProcessID"", ""U_LoginWin"", ""U_LoginSBO"", ""U_Series"", ""U_DocNum"", ""U_FirstSeen"", ""U_LastSeen"") " &
                                 "VALUES ('" & p(0) & "', '" & p(0) & "', 'LNTDevis', '" & Environment.MachineName & "', '" & p(1) & "', '" & Environment.UserName & "', 'manager', '1', '" & p(2) & "', '2020-01-01 00:00:00', '2020-01-01 00:00:00')")
            Next
            ' Only the row of the exited process is removed, so document number 4242 is the one
            ' left.
            clsDocMonitor.ClearInexistantProcess()
            Assert.Equal("4242", SBOTools.GetSelect("SELECT STRING_AGG(""U_DocNum"", ',') FROM ""@IXVINOR_DOCOUVERTS"" WHERE ""U_AppName"" = 'LNTDevis'"))
            oAutre.Kill()
        End Using

        ' The quotation shown in the client: the timer keeps its row seen.
        Dim oForm = SBOTools.SBOapp.Forms.Add("LNT149", SAPbouiCOM.BoFormTypes.ft_Sizable, 149)
        Dim oDS = oForm.DataSources.DBDataSources.Add("OQUT")
        oDS.SetValue("Series", 0, "1") : oDS.SetValue("DocNum", 0, "4242")
        oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Dim dFin As Date = Now.AddSeconds(2.5)
        Do While Now < dFin : Application.DoEvents() : Threading.Thread.Sleep(50) : Loop
        clsDocMonitor.SetTimerAutoActu(0)
        oForm.Close()
        ' The last-seen time must have moved away from the old value written above.
        Assert.NotEqual("2020-01-01 00:00:00", SBOTools.GetSelect("SELECT ""U_LastSeen"" FROM ""@IXVINOR_DOCOUVERTS"" WHERE ""Code"" = 'LNT1'"))

        ' WriteClose removes the row for series 1, number 4242, which is the last row for this app
        ' name.
        clsDocMonitor.WriteClose(1, 4242)
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_DOCOUVERTS"" WHERE ""U_AppName"" = 'LNTDevis'"))
    End Sub

End Class
