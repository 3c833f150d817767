Imports System.Reflection
Imports Xunit
Imports IXVINOR_ClassLib
Imports B1CrystalBox_Viewer
Imports B1_CrystalBox_Tools
Imports B1CrystalBox
Imports LorriNo

''' <summary>The program's windows as a user drives them (P1-P4, P12-P14), a timer answering the dialogs. With the
''' schema's tests; it also sets LicenseLib and SBOTools (LorriNo tests): the collection runs alone.</summary>
<Collection(ProgramTests.Params)>
Public Class ProgramTests
    ''' <summary>
    ''' Any class whose Collection attribute uses this same string joins the collection defined at
    ''' the end of the file, where parallel runs are disabled.
    ''' </summary>
    Public Const Params As String = "Test collection for B1CrystalBox.Tests.ViewerToolsTests"

    Private Shared ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ProgramTests")
    ''' <summary>
    ''' Filled by Answer's timer with the text of each message box it closes, and cleared at each
    ''' new Answer.
    ''' </summary>
    Friend Shared ReadOnly Messages As New List(Of String)
    Private Shared ReadOnly Rpt As String = IO.Path.Combine(Dir, "Releve.rpt")

    ''' <summary>
    ''' The report file is plain key=value text. Its query returns the Client parameter and a Solde
    ''' of 12.5, which the preview must show as Dupont SA | 12.5.
    ''' </summary>
    Shared Sub New()
        B1CrystalBox_Tools.Init()
        IO.Directory.CreateDirectory(Dir)
        IO.File.WriteAllLines(Rpt, {"Title=Relevé", "Connection=127.0.0.1|public|postgres", "Param=Client|String", "Query=SELECT {?Client} AS ""Client"", 12.5 AS ""Solde"""})
        ' The password is saved encrypted with StrCrypt and key K in both sections below.
        Dim sPass As String = Objets.StrCrypt("postgres", B1CrystalBox_Tools.K)
        ' The parameters database, then (Paramètres) the reports' connection.
        For Each a In {({"Planification", "SQLServer=127.0.0.1", "ServerType=HANADB", "SQLShared=False", "SQLLogin=postgres", "SQLPass=" & sPass}),
                       ({"Params", "cReplaceLogin=True", "tServer=127.0.0.1", "tLogin=postgres", "tPassword=" & sPass, "tBase=public", "cAuthWin=False"})}
            ' The first element of each array is the settings section, and the rest are split at
            ' the first = only. For example, a=b=c stores key a with value b=c.
            For Each s As String In a.Skip(1)
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, a(0), s.Remove(s.IndexOf("="c)), s.Substring(s.IndexOf("="c) + 1), Nothing)
            Next
        Next
    End Sub

    ''' <summary>A form's control or field by name</summary>
    Friend Shared Function P(Of T)(o As Object, name As String) As T
        ' A property is looked up first, then a field, public or not. If neither exists, GetField
        ' returns Nothing and the call throws.
        Const b As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim pi As PropertyInfo = o.GetType.GetProperty(name, b)
        Return CType(If(pi IsNot Nothing, pi.GetValue(o), o.GetType.GetField(name, b).GetValue(o)), T)
    End Function

    ''' <summary>Each window opened from now on goes to pAnswer; message boxes to Messages, then closed</summary>
    Friend Shared Function Answer(pAnswer As Action(Of Form)) As Timer
        Messages.Clear()
        ' Windows already open are marked as seen, so only windows opened afterwards are handled,
        ' and HashSet.Add lets each one be handled once.
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        ' The Tick handler runs on the UI thread, including inside the message loop of a modal
        ' dialog, so windows shown by ShowDialog are answered too. Callers dispose the timer with
        ' Using to stop it.
        Dim t As New Timer With {.Interval = 150}
        AddHandler t.Tick, Sub()
                               ' ToList takes a snapshot, because closing windows changes
                               ' Application.OpenForms while the loop runs.
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso seen.Add(x)).ToList()
                                   If f.GetType.Name = "MessageBoxForm" Then
                                       Messages.Add(P(Of String)(f, "msgbox_text"))
                                       ' Close and the answer are posted with BeginInvoke, so they
                                       ' run after the tick returns rather than inside it.
                                       f.BeginInvoke(New Action(AddressOf f.Close))
                                   ElseIf pAnswer IsNot Nothing Then
                                       f.BeginInvoke(New Action(Sub() pAnswer(f)))
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Answers an input box</summary>
    Private Shared Sub Fill(f As Form, pValue As String)
        ' The first text box gets the value and the OK button is clicked; a form without either
        ' throws.
        f.Controls.OfType(Of TextBox).First.Text = pValue
        f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row of a query on the parameters connection.
    ''' </summary>
    Private Shared ReadOnly Scalar As Func(Of String, Object) = Function(sql) ADOTools.QueryToDataTable(sql, B1CrystalBox_Tools.AdocnParams, "").Rows(0)(0)

    ''' <summary>The menu as the program starts it; hidden after use (disposed, it breaks later dialogs under Mono)</summary>
    Private Shared Function Menu() As frmMenuPrincipal
        Dim frm As New frmMenuPrincipal
        ' Reset so that the menu runs its startup again, as on a fresh start.
        modMaster.Initialized = False ' one menu per process: each one here is a new start
        frm.Show() : Application.DoEvents()
        ' Its Preview_Ended handler would end the test run for a menu never shown
        frm.GetType.GetProperty("modmasterForEvent", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(frm, Nothing)
        Return frm
    End Function

    ''' <summary>After rows other tests insert: a catalogue, no export short of its format, identities past their codes</summary>
    Private Shared Sub Tidy()
        Dim cn = B1CrystalBox_Tools.AdocnParams
        ' The Cnx row is inserted only when the table is empty.
        cn.Execute("INSERT INTO ""Cnx""(""Code"", ""GeneralSettings"") SELECT 1, '" & New IXVINOR_GeneralServiceSettings.clsGeneralSetting().ToXML() & "' WHERE NOT EXISTS (SELECT 1 FROM ""Cnx"")")
        cn.Execute("DELETE FROM ""CRExports"" WHERE ""FileType"" IS NULL")
        For Each sTable As String In {"Tasks", "CRFiles", "CRExports"}
            ' Each serial sequence is set to the table's largest Code, so the next insert takes
            ' the following number instead of clashing with rows inserted with explicit codes.
            cn.Execute("SELECT setval(pg_get_serial_sequence('""" & sTable & """', 'Code'), MAX(""Code"")) FROM """ & sTable & """")
        Next
    End Sub

    ''' <summary>The scheduler as "Planifier..." opens it (its load warns about the licence)</summary>
    Friend Shared Function Planif() As B1CrystalBox.frmPlanif
        Tidy()
        Dim frm As New frmPlanif
        ' The timer runs only during Show, which records and closes the licence warning raised by
        ' the form's load.
        Using Answer(Nothing) : frm.Show() : End Using
        Return frm
    End Function

    <Fact>
    Public Sub Start_ConnectsTheParametersDatabase_ShowsTheMenu()
        Using t As Timer = Answer(Nothing)
            Dim frm As frmMenuPrincipal = Menu()
            Assert.True(frm.Visible AndAlso frm.ShowInTaskbar AndAlso modMaster.Initialized)
            Assert.Empty(Messages) ' schema found: no offer to create it
            ' A second call to main after the menu has started must also return OK.
            Assert.Equal(modMaster.enRetourMain.OK, modMaster.main("", CrystalBox_Viewer.enRunMode.modeStandalone))
            frm.Hide()
        End Using
    End Sub

    <Fact>
    Public Sub ConsulterUnEtat_ShowsTheReportForTheValueAsked_RaisesPreviewEnded()
        Dim sShown As String = "", bEnded As Boolean
        AddHandler CrystalBox_Viewer.Preview_Ended, Sub() bEnded = True
        Using Answer(Sub(f)
                         ' Any window other than the viewer is the parameter prompt, answered with
                         ' Dupont SA.
                         If f.Name <> "frmCRWViewer" Then Fill(f, "Dupont SA") : Exit Sub
                         ' Seen while it asks the parameter value (in its Load): read once shown
                         AddHandler f.Shown, Sub()
                                                 sShown = P(Of Control)(f, "crViewer").Text
                                                 f.BeginInvoke(New Action(AddressOf f.Close))
                                             End Sub
                     End Sub)
            CrystalBox_Viewer.Init(CrystalBox_Viewer.enRunMode.modePreview, False)
            ' DoPreview must return FnctOK and raise Preview_Ended, which bEnded records.
            Assert.Equal(CrystalBox_Viewer.enExportStatut.FnctOK, CrystalBox_Viewer.DoPreview(Rpt, ""))
        End Using
        Assert.True(bEnded)
        Assert.Contains("Dupont SA | 12.5", sShown)
    End Sub

    <Fact>
    Public Sub Parametres_Saved_TestMailSent_ParamsSMTPOneRow()
        Dim sMailDir As String = IO.Path.Combine(Dir, "mail")
        If IO.Directory.Exists(sMailDir) Then IO.Directory.Delete(sMailDir, True)
        ' The port is 3700 plus the process id modulo 1000, from 3700 to 4699, so separate
        ' processes use different ports. For example, process 12345 uses 4045.
        Dim sServer As String = "127.0.0.1:" & (3700 + Process.GetCurrentProcess().Id Mod 1000)
        Using smtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l " & sServer & " -c aiosmtpd.handlers.Mailbox " & sMailDir) With {.UseShellExecute = False})
            Try
                ' Gives the SMTP server time to listen before a mail is sent.
                Threading.Thread.Sleep(1500)
                Dim frm As frmMenuPrincipal = Menu(), iTest As Integer = 0
                Using Answer(Sub(f)
                                 If f.Name <> "frmParams" Then Fill(f, "support@pt.fr") : Exit Sub
                                 P(Of TextBox)(f, "tServeurSMTP").Text = sServer
                                 P(Of TextBox)(f, "tExpediteur").Text = "planif@pt.fr"
                                 P(Of CheckBox)(f, "cSMTPAuth").Checked = False : P(Of CheckBox)(f, "cUseSSL").Checked = False
                                 P(Of TabControl)(f, "TabControl1").SelectedIndex = 1
                                 iTest += 1
                                 ' Only the first opening sends the test mail, so the mailbox must
                                 ' hold exactly one message.
                                 If iTest = 1 Then P(Of Button)(f, "bTestMail").PerformClick()
                                 P(Of Button)(f, "bOk").PerformClick()
                             End Sub)
                    P(Of Button)(frm, "bParametres").PerformClick()
                    Dim iRows As Object = Scalar("SELECT COUNT(*) FROM ""ParamsSMTP""")
                    P(Of Button)(frm, "bParametres").PerformClick()
                    ' Saving the settings twice must leave the ParamsSMTP row count unchanged.
                    Assert.Equal(iRows, Scalar("SELECT COUNT(*) FROM ""ParamsSMTP"""))
                End Using
                frm.Hide()
                Assert.Contains("Message de test correctement envoyé à l'adresse de support", Messages)
                Assert.Equal(sServer, CrystalBox_Viewer.clsParams.load().Mail_ServeurSMTP)
                Assert.Equal(sServer & "|planif@pt.fr", Scalar("SELECT ""Server"" || '|' || ""Sender"" FROM ""ParamsSMTP"" WHERE ""Code"" = 1"))
                ' Single fails when the mailbox's new folder holds no message or more than one.
                Assert.Contains("To: support@pt.fr", IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(sMailDir, "new")).Single))
            Finally
                smtp.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GuideAndAPropos_Open()
        Dim sSeen As New List(Of String), frm As frmMenuPrincipal = Menu()
        Using Answer(Sub(f)
                         ' The About window is recorded by its product and version labels, and any
                         ' other window by its name.
                         sSeen.Add(If(f.Name = "frmAPropos", P(Of Label)(f, "lProduit").Text & " " & P(Of Label)(f, "lVersion").Text, f.Name))
                         f.Close()
                     End Sub)
            P(Of Button)(frm, "bGuide").PerformClick()
            P(Of Button)(frm, "bAPropos").PerformClick()
        End Using
        frm.Hide()
        Assert.Equal({"frmGuide", "B1-CrystalBox Version " & Assembly.GetEntryAssembly.GetName.Version.ToString}, sSeen.ToArray)
    End Sub

    <Fact>
    Public Sub Search_FindsALogText_AClickSelectsTheNode()
        Dim cn = B1CrystalBox_Tools.AdocnParams
        cn.Execute("DELETE FROM ""Tasks"" WHERE ""Name"" = 'PT Recherche'")
        Tidy()
        cn.Execute("INSERT INTO ""Tasks""(""Name"") VALUES('PT Recherche')")
        ' The file row is linked to the newest task, and the log row to that file's export.
        cn.Execute("INSERT INTO ""CRFiles""(""Name"", ""TaskCode"") SELECT '" & Rpt & "', MAX(""Code"") FROM ""Tasks""")
        Dim sFile As String = CStr(Scalar("SELECT MAX(""Code"") FROM ""CRFiles"""))
        cn.Execute("INSERT INTO ""CRExports""(""Name"", ""CRFileCode"", ""DB"", ""CnxType"", ""IfRow"", ""FileType"", ""NumOfPrint"") VALUES('PT Export', " & sFile & ", '', 1, 0, 0, 0)")
        cn.Execute("INSERT INTO ""Logs""(""CRExportCode"", ""Commande"", ""Details"") SELECT ""Code"", 'cmd', 'Envoi refusé pt-7731' FROM ""CRExports"" WHERE ""CRFileCode"" = " & sFile)

        Using frm As frmPlanif = Planif(), t As Timer = Answer(Nothing), search As New frmSearch(frm)
            search.Show()
            ' The text is typed in a different case from the log details, and the search must
            ' still find one row.
            P(Of TextBox)(search, "TBLog").Text = "PT-7731"
            P(Of Button)(search, "BSearch").PerformClick()
            Dim dgv As DataGridView = P(Of DataGridView)(search, "DGVSearch")
            Assert.Equal("1 ligne", P(Of Label)(search, "LNbLigne").Text)
            Assert.Equal("PT Export", dgv.Rows(0).Cells("ExportName").Value)
            ' OnCellClick is protected, so it is called by reflection. A click on row 0 must
            ' select the tree node named F plus the file's code.
            GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dgv, {New DataGridViewCellEventArgs(3, 0)})
            Assert.Equal("F" & sFile, P(Of TreeView)(frm, "tvTache").SelectedNode.Name)
        End Using
    End Sub

    <Fact>
    Public Sub Scheduler_MenusAndSideWindows()
        Dim sSeen As New List(Of String), frm As frmPlanif = Planif()
        Using Answer(Sub(f)
                         sSeen.Add(f.Name)
                         ' The connection dialog gets OK. Every window except the mail prompt is
                         ' then closed.
                         If f.Name = "frmPlanifCnxSQL" Then P(Of Button)(f, "bOK").PerformClick()
                         If f.Name <> "frmPromptMail" Then f.Close() : Exit Sub
                         P(Of TextBox)(f, "tSupportMail").Text = "support@pt.fr"
                         P(Of TextBox)(f, "tExpMail").Text = "service@pt.fr"
                         P(Of Button)(f, "bOk").PerformClick()
                     End Sub)
            P(Of Button)(frm, "bParamsService").PerformClick()
            Assert.Equal("support@pt.fr service@pt.fr", B1CrystalBox_Tools.GetEmailSupport() & " " & B1CrystalBox_Tools.EmailExp)
            Dim cbThread As CheckBox = P(Of CheckBox)(frm, "cbService_ExeInThread")
            ' The box is set to the opposite value and then back, so it ends as it started, and
            ' each value must show in IsExeInThread.
            For Each bThread As Boolean In {Not cbThread.Checked, cbThread.Checked}
                cbThread.Checked = bThread
                Assert.Equal(bThread, B1CrystalBox_Tools.IsExeInThread())
            Next
            Dim tv As TreeView = P(Of TreeView)(frm, "tvTache")
            P(Of ToolStripMenuItem)(frm, "ExpandAllToolStripMenuItem").PerformClick()
            ' Only top-level nodes are checked: after expanding, each is expanded or has no
            ' children; after collapsing, none is expanded.
            Assert.True(tv.Nodes.Cast(Of TreeNode).All(Function(n) n.IsExpanded OrElse n.Nodes.Count = 0))
            P(Of ToolStripMenuItem)(frm, "CollapseAllToolStripMenuItem").PerformClick()
            Assert.True(tv.Nodes.Cast(Of TreeNode).All(Function(n) Not n.IsExpanded))
            P(Of ToolStripMenuItem)(frm, "LicenceToolStripMenuItem").PerformClick()
            Using cnx As New frmPlanifCnxSQL
                ' The timer clicks bOK in this modal dialog, which must show the server and server
                ' type saved by the shared constructor.
                cnx.ShowDialog() ' loads the settings GetAdocnParams reads, OK saves them back
                Assert.True(cnx.CloseOK AndAlso P(Of TextBox)(cnx, "tServerName").Text = "127.0.0.1" AndAlso P(Of ComboBox)(cnx, "cbServerType").Text = "HANADB")
            End Using
            P(Of ToolStripMenuItem)(frm, "QuitterToolStripMenuItem").PerformClick()
            Assert.True(frm.IsDisposed)
        End Using
        Assert.Equal({"frmPromptMail", "FrmLicServ", "frmPlanifCnxSQL"}, sSeen.ToArray)
    End Sub

    ''' <summary>No service manager here: the status timer keeps the window; no licence, no start</summary>
    <Fact>
    Public Sub Service_StatusTimerKeepsTheWindow_StartRefusedWithoutLicence()
        ' SBOTools is shared with the LorriNo tests, so the company is swapped for prog_tests here
        ' and restored in Finally.
        Dim oSaved As SAPbobsCOM.Company = SBOTools.SBOcomp
        Dim oComp As New SAPbobsCOM.Company With {.Server = "127.0.0.1", .CompanyDB = "prog_tests", .UserName = "manager", .DbUserName = "postgres", .DbPassword = "postgres"}
        Assert.Equal(0, oComp.Connect())
        Try
            SBOTools.SBOcomp = oComp
            LicenseLib.CheckInstall(False) ' the licence table, without licence
            Using frm As frmPlanif = Planif(), t As Timer = Answer(Nothing)
                ' Messages are pumped for about 2.4 seconds, 120 times 20 ms, so the form's status
                ' timer can tick.
                For i As Integer = 1 To 120 : Application.DoEvents() : Threading.Thread.Sleep(20) : Next ' Timer1 -> MajEtatService
                Assert.True(frm.Visible AndAlso P(Of Timer)(frm, "Timer1").Enabled)
                Assert.NotNull(P(Of PictureBox)(frm, "StatutService").Image)
                P(Of Button)(frm, "bDemarrer").PerformClick()
                Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.Statut)
                ' With no licence, starting the service must leave the status Empty and show only
                ' that status in a message.
                Assert.Equal({CStr(LicenseLib.enLicenseStatut.Empty)}, Messages.ToArray) ' the status, not ServiceController's error
            End Using
        Finally
            SBOTools.SBOcomp = oSaved
        End Try
    End Sub

End Class

''' <summary>
''' xUnit does not run this collection in parallel with any other.
''' </summary>
<CollectionDefinition(ProgramTests.Params, DisableParallelization:=True)>
Public Class ParamsCollection
End Class
