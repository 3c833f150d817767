Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports B1_CrystalBox_Tools
Imports T = B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports GS = IXVINOR_GeneralServiceSettings.clsGeneralSetting

''' <summary>
''' Jobs P5-P11 through the library calls behind frmPlanif's buttons, then the rules they rest on. The
''' parameters schema is the program's own, which ViewerToolsTests drops: hence its collection.
''' </summary>
<Collection("Test collection for B1CrystalBox.Tests.ViewerToolsTests")>
Public Class SchedulerTests

    ''' <summary>
    ''' Shared scratch folder for every test here: the fake .rpt files, the "out" export folder and
    ''' each SMTP mailbox all sit under it.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "SchedulerTests")
    Private Const CnxName As String = "SBO SCHED"
    Private Const Manual As enExecMode = enExecMode.Manual

    ''' <summary>
    ''' Joins Dir with each name in order, so InDir("out", "x.pdf") gives Dir\out\x.pdf.
    ''' </summary>
    Private Shared Function InDir(ParamArray names() As String) As String
        Return Path.Combine({Dir}.Concat(names).ToArray)
    End Function

    Private Shared Function Cn() As ADODB.Connection
        Return T.AdocnParams
    End Function

    Private Shared Sub Sql(sText As String, ParamArray values() As Object)
        Using c As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres")
            c.Open()
            Using cmd As New Npgsql.NpgsqlCommand("SET search_path TO ""IXVINOR_CrystalParams"", public; " & sText, c)
                For i As Integer = 0 To values.Length - 1 : cmd.Parameters.AddWithValue("p" & i, values(i)) : Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads through the library's own connection. Rows(0) throws on an empty result, so the query
    ''' must return at least one row.
    ''' </summary>
    Private Shared Function Scalar(sText As String) As Object
        Return ADOTools.QueryToDataTable(sText, Cn(), "").Rows(0)(0)
    End Function

    ''' <summary>
    ''' Each test calls this first, and it can run repeatedly: it writes the scheduler's settings,
    ''' initialises the tools, makes sure the named connection exists, reseeds the company tables
    ''' and rewrites the fake report files.
    ''' </summary>
    Private Shared Sub Prepare()
        ' Each pair is split on its first "=" only. The key is the text before it and the value is
        ' everything after, so an encrypted password that itself holds "=" is kept whole.
        For Each kv In {"SQLServer=127.0.0.1", "ServerType=HANADB", "SQLShared=False", "SQLLogin=postgres", "SQLPass=" & StrCrypt("postgres", T.K)}
            GlobalSaveSetting(T.AppName, "Planification", kv.Split("="c)(0), kv.Substring(kv.IndexOf("="c) + 1))
        Next
        ' Init comes after the settings are written and before CheckInstall, whose success the
        ' later catalogue query needs.
        T.Init()
        Assert.True(T.CheckInstall())
        ' An empty Cnx table starts a fresh catalogue. Otherwise the stored one is extended, so
        ' other entries survive.
        Dim oGS As GS = If(CLng(Scalar("SELECT COUNT(*) FROM ""Cnx""")) = 0, New GS, T.GetGeneralSetting())
        If Not oGS.DataBases.Exists(Function(d) d.name = CnxName) Then
            oGS.DataBases.Add(New GS.DataBaseSettings With {.name = CnxName, .P_SERVEUR_Name = "127.0.0.1", .P_SERVEUR_Type = "HANADB",
                              .P_SERVEUR_DB = "SCHED_TESTS", .P_SERVEUR_Login = "postgres", .P_SERVEUR_Pass = "postgres", .P_SBO_User = "manager"})
            ' The whole table is replaced by a single row, code 1, holding the serialized
            ' catalogue.
            Sql("DELETE FROM ""Cnx""; INSERT INTO ""Cnx""(""Code"", ""GeneralSettings"") VALUES(1, @p0)", oGS.ToXML())
        End If
        ' Connects once through the named entry and disconnects straight away.
        oGS.DBItem(CnxName).GetDICompany(Nothing, True).Disconnect()
        ' ON CONFLICT keeps the customer insert repeatable. The user table is wiped and refilled,
        ' so the user code "manager" maps to exactly one mail address, the one P10 expects in the
        ' To header.
        Sql("INSERT INTO ""SCHED_TESTS"".""OCRD""(""CardCode"", ""CardName"") VALUES('C001', 'Dupont SA') ON CONFLICT DO NOTHING;
             DELETE FROM ""SCHED_TESTS"".""OUSR""; INSERT INTO ""SCHED_TESTS"".""OUSR""(""USERID"", ""USER_CODE"", ""E_Mail"") VALUES(1, 'manager', 'manager@sched.example')")
        Directory.CreateDirectory(Dir)
        ' These fake reports are text lines: a title, one "Param=name|type" line per parameter,
        ' and a query whose {?name} placeholders take the parameter values. Ventes has two
        ' parameters and Liste one, which matches what NewExport fills in.
        File.WriteAllLines(InDir("Ventes.rpt"), {"Title=Ventes", "Param=Client|String", "Param=Montant|Number",
            "Query=SELECT ""CardCode"", ""CardName"", {?Montant} AS ""Montant"" FROM ""OCRD"" WHERE ""CardCode"" = {?Client}"})
        File.WriteAllLines(InDir("Liste.rpt"), {"Title=Liste", "Param=Titre|String"})
        File.WriteAllText(InDir("conditions.txt"), "Conditions")
    End Sub

    ''' <summary>
    ''' Deletes every earlier task whose name starts with sName, including the " (bis)" copies made
    ''' by P6, so reruns start clean. It then saves a new task and returns its code.
    ''' </summary>
    Private Shared Function NewTask(sName As String) As String
        Sql("DELETE FROM ""Tasks"" WHERE ""Name"" LIKE @p0 || '%'", sName)
        Return New clsTask("", Cn(), Manual) With {.Name = sName}.Save().ToString
    End Function

    Private Shared Function NewFile(sTask As String, sRpt As String) As String
        Return New clsFileRPT("", Cn(), Manual) With {.TaskCode = sTask, .Path = InDir(sRpt)}.Save().ToString
    End Function

    ''' <summary>Ventes.rpt's parameters when the file name starts with "ventes"</summary>
    Private Shared Function NewExport(sFile As String, sName As String, sFileName As String, Optional setup As Action(Of clsExport) = Nothing) As String
        ' Every export writes into Dir\out through the connection set up in Prepare.
        Dim e As New clsExport("", Cn(), Manual) With {.FileCode = sFile, .Name = sName, .CnxName = CnxName, .ExportFilePath = InDir("out"), .ExportFileName = sFileName}
        ' In this single-line If, both Adds after Then belong to the Then branch. A Ventes export
        ' gets Client=C001 and Montant=125, and any other export gets Titre set to its own name.
        If sFileName.StartsWith("ventes") Then e.ParamsRPT.Add("Client", "C001") : e.ParamsRPT.Add("Montant", "125") Else e.ParamsRPT.Add("Titre", sName)
        ' setup runs after these defaults, so it can override any of them.
        If setup IsNot Nothing Then setup(e)
        Return e.Save().ToString
    End Function

    ''' <summary>sKind: "30" (minutes), OneShot, Day, Week (sValue: days from Monday, "0100100"), Month</summary>
    Private Shared Function Plan(sTask As String, sKind As String, Optional sValue As String = Nothing, Optional dHour As Date = Nothing, Optional seq As DataTable = Nothing) As String
        ' The default is ExecMode 2 with Value2 and Hour2. A numeric sKind switches to mode 1, an
        ' interval: "30" gives every 30 minutes, and EachMode is left at its default, which P7
        ' reads back as OneShot.
        Dim p As New clsPlanif("", Cn(), Manual) With {.TaskCode = sTask, .ExecMode = 2, .Value2 = sValue, .Hour2 = dHour, .Seq = seq}
        If IsNumeric(sKind) Then
            p.ExecMode = 1 : p.Value1 = CInt(sKind) : p.UnitValue1 = "Minutes"
        Else
            ' sKind must match a member name of enPlanifEachMode exactly, or Enum.Parse throws.
            p.EachMode = [Enum].Parse(GetType(clsPlanif.enPlanifEachMode), sKind)
        End If
        If sKind = "Week" Then
            ' Each of the first seven characters becomes a day flag from Monday on. "0100100" sets
            ' Tuesday and Friday only.
            Dim d = sValue.Select(Function(c) c = "1"c).ToArray
            p.Monday = d(0) : p.Tuesday = d(1) : p.Wednesday = d(2) : p.Thursday = d(3) : p.Friday = d(4) : p.Saturday = d(5) : p.Sunday = d(6)
        End If
        Return p.Save().ToString
    End Function

    ''' <summary>
    ''' One row per export, in the order given, with an empty file cell and a delay of "0". That
    ''' order is what Rule_ASequenceRunsItsExportsInItsOrder checks.
    ''' </summary>
    Private Shared Function Seq(ParamArray exports() As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Fichier") : dt.Columns.Add("Export") : dt.Columns.Add("Delais")
        For Each e In exports : dt.Rows.Add("", e, "0") : Next
        Return dt
    End Function

    ''' <summary>As "Exécuter" on an export node</summary>
    Private Shared Sub Run(sExport As String)
        ' The export is fully loaded before Execute, as the tree's run button does.
        Dim e As New clsExport(sExport, Cn(), Manual)
        e.Load()
        e.Execute()
    End Sub

    ''' <summary>pAction with a local SMTP server in the settings; gives the mails received</summary>
    Private Shared Function WithSmtp(pAction As Action) As String()
        ' A new mailbox path on each call keeps mails from earlier calls out of the result.
        Dim sMail As String = InDir("mail" & Guid.NewGuid.ToString("N"))
        ' Mod binds tighter than +, so the port is 3600 + (process id Mod 1000), between 3600 and
        ' 4599. For example, process 12345 gets 3945.
        Dim iPort As Integer = 3600 + Process.GetCurrentProcess().Id Mod 1000
        ' aiosmtpd's Mailbox handler stores each received message as a file in a Maildir, under
        ' its "new" subfolder, which is read at the end.
        Using smtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & iPort & " -c aiosmtpd.handlers.Mailbox " & sMail) With {.UseShellExecute = False})
            Try
                ' The server address and the auth/SSL switches are written before the action runs,
                ' so the mailer reads this local server without authentication or SSL.
                GlobalSaveSetting(T.AppName, "Params", "tServeurSMTP", "127.0.0.1:" & iPort)
                For Each k In {"cSMTPAuth", "cUseSSL"} : GlobalSaveSetting(T.AppName, "Params", k, False) : Next
                ' Gives the Python server time to bind its port before anything is sent.
                Threading.Thread.Sleep(1500)
                pAction()
            Finally
                ' The server is killed even when the action throws, so it never outlives the call.
                smtp.Kill()
            End Try
        End Using
        ' No "new" folder means no mail arrived, which gives an empty array. Callers use Single,
        ' which fails unless exactly one mail came.
        Return If(Directory.Exists(Path.Combine(sMail, "new")), Directory.GetFiles(Path.Combine(sMail, "new")).Select(Function(f) File.ReadAllText(f)).ToArray, {})
    End Function

    <Fact>
    Public Sub P5_TheConnectionListIsReadAndConnects()
        Prepare()
        ' The catalogue saved in Prepare passed through ToXML, which ServiceLibsTests shows holds
        ' no clear password, yet the entry read back gives it in plain text.
        Assert.Equal("postgres", T.GetGeneralSetting().DBItem(CnxName).P_SERVEUR_Pass)
        Assert.Equal("SCHED_TESTS", T.ConnectSBOWithCnxName(CnxName, Cn()).CompanyDB)
    End Sub

    <Fact>
    Public Sub P6_TaskSavedDuplicatedWithItsChildrenAndRemoved()
        Prepare()
        Dim sTask As String = NewTask("SCHED Tâche")
        ' Saving under an existing code updates that task, and TimeOut 90 must survive the reload
        ' below.
        Call New clsTask(sTask, Cn(), Manual) With {.Name = "SCHED Tâche", .TimeOut = 90}.Save()
        Plan(sTask, "Day", , #6:00:00 AM#)
        NewExport(NewFile(sTask, "Liste.rpt"), "Liste", "liste.pdf")
        Dim oTask As New clsTask(sTask, Cn(), Manual)
        oTask.Load()
        Assert.Equal(90, oTask.TimeOut)

        Dim sCopy As String = T.DuplicationTask(oTask, Cn()).ToString
        ' Builds "name planifCount exportCount" for the copy. "(bis) 1 1" means the name got its
        ' suffix and the one schedule and the one export were copied with it.
        Assert.Equal("SCHED Tâche (bis) 1 1", Scalar("SELECT ""Name"" || ' ' || (SELECT COUNT(*) FROM ""Planifications"" WHERE ""TaskCode"" = t.""Code"") || ' ' || " &
            "(SELECT COUNT(*) FROM ""CRFiles"" f JOIN ""CRExports"" e ON e.""CRFileCode"" = f.""Code"" AND f.""TaskCode"" = t.""Code"") FROM ""Tasks"" t WHERE ""Code"" = " & sCopy))
        ' Removing the copied task must also remove its report files.
        Call New clsTask(sCopy, Cn(), Manual).Remove()
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ""CRFiles"" WHERE ""TaskCode"" = " & sCopy))
    End Sub

    <Fact>
    Public Sub P7_EachScheduleKindAndItsSequenceEnteredInTheGridReadBack()
        Prepare()
        Dim sTask As String = NewTask("SCHED Planifs")
        Dim sListe As String = NewFile(sTask, "Liste.rpt"), sVentes As String = NewFile(sTask, "Ventes.rpt")
        Dim exports = {NewExport(sVentes, "Ventes", "ventes_seq.pdf"), NewExport(sListe, "Liste", "liste.pdf")}
        ' codes(2), the weekly schedule, is the one whose sequence is entered through the grid.
        Dim codes = {Plan(sTask, "15"), Plan(sTask, "OneShot", "20/01/2027", #11:50:00 PM#), Plan(sTask, "Week", "0100100", #8:30:00 AM#), Plan(sTask, "Month", "15", #7:45:00 AM#)}
        ' The weekly schedule's sequence, picked cell by cell in the scheduler's grid, then saved
        Dim shown As String = ""
        Using frm As B1CrystalBox.frmPlanif = ProgramTests.Planif(), t As Timer = ProgramTests.Answer(Nothing)
            Dim tv = ProgramTests.P(Of TreeView)(frm, "tvTache"), dgv = ProgramTests.P(Of DataGridView)(frm, "dgvSeq")
            ' Tree keys are "T" plus the task code and "P" plus the schedule code.
            tv.SelectedNode = tv.Nodes("T" & sTask).Nodes("P" & codes(2))
            ProgramTests.P(Of CheckBox)(frm, "cbSeq").Checked = True
            ' Each row gives file, export and delay. Ventes waits 5 and Liste 0.
            For Each row In {({"Ventes.rpt", "Ventes", "5"}), ({"Liste.rpt", "Liste", "0"})}
                ' Always the last row, the grid's new-row placeholder, so each triple fills a
                ' fresh row.
                Dim iRow As Integer = dgv.Rows.Count - 1
                For iCol As Integer = 0 To 2
                    dgv.CurrentCell = dgv.Rows(iRow).Cells(iCol)
                    dgv.BeginEdit(True)
                    Dim cb = TryCast(dgv.EditingControl, ComboBox)
                    ' Combo cells pick the item whose text ends with the wanted value. The one
                    ' plain text cell takes row(2), the delay.
                    If cb Is Nothing Then dgv.EditingControl.Text = row(2) Else cb.SelectedIndex = cb.Items.Cast(Of Object).ToList.FindIndex(Function(i) cb.GetItemText(i).EndsWith(row(iCol)))
                    ' DoEvents lets the grid commit the edit and add the next placeholder row.
                    dgv.EndEdit() : Application.DoEvents()
                Next
            Next
            ' After saving, the task node and then the schedule node are selected again, so the
            ' grid reloads from the database and shows what was stored.
            ProgramTests.P(Of Button)(frm, "bEnr").PerformClick()
            tv.SelectedNode = tv.Nodes("T" & sTask)
            tv.SelectedNode = tv.Nodes("T" & sTask).Nodes("P" & codes(2))
            ' Skips the placeholder row. Cells 1 and 2 hold the export code and the delay.
            shown = String.Join(" ", dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(1).Value & "/" & r.Cells(2).Value))
            Assert.Empty(ProgramTests.Messages)
        End Using
        ' The export column stores export codes, not export names.
        Assert.Equal(exports(0) & "/5 " & exports(1) & "/0", shown)
        ' A schedule read back without a sequence is saved again as it is
        Dim oMonth As New clsPlanif(codes(3), Cn(), Manual)
        oMonth.Load() : oMonth.Save()
        Dim read = Function(c As String)
                       Dim p As New clsPlanif(c, Cn(), Manual)
                       p.Load()
                       ' Builds one line per schedule. The weekly one gives "2 0  Week  True True
                       ' 08:30 a,b", with double spaces where UnitValue1 and Value2 are empty.
                       Return String.Join(" ", p.ExecMode, p.Value1, p.UnitValue1, p.EachMode, p.Value2, p.Tuesday, p.Friday, p.Hour2.ToString("HH:mm"), If(p.Seq Is Nothing, "", String.Join(",", p.Seq.Rows.Cast(Of DataRow).Select(Function(r) r("Export")))))
                   End Function
        ' The interval schedule reads back with EachMode OneShot and an hour of 00:00 because it
        ' never set them.
        Assert.Equal({"1 15 Minutes OneShot  False False 00:00 ", "2 0  OneShot 20/01/2027 False False 23:50 ", "2 0  Week  True True 08:30 " & String.Join(",", exports), "2 0  Month 15 False False 07:45 "}, codes.Select(read))
        Call New clsPlanif(codes(2), Cn(), Manual).Remove()
        ' Removing a schedule also deletes its sequence rows.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ""Sequences"" WHERE ""PlanifCode"" = " & codes(2)))
    End Sub

    <Fact>
    Public Sub P8_ReportFileAndItsParametersReadFromTheRpt()
        Prepare()
        Dim sFile As String = NewFile(NewTask("SCHED Fichiers"), "Ventes.rpt")
        Dim oFile As New clsFileRPT(sFile, Cn(), Manual)
        oFile.Load()
        Assert.Equal(InDir("Ventes.rpt"), oFile.Path)
        ' As a new export in frmPlanif: the selected file node
        Dim tv As New TreeView
        ' LoadRPTParams takes the file code from the selected node's "F"-prefixed key.
        tv.SelectedNode = tv.Nodes.Add("T1", "t").Nodes.Add("F" & sFile, "f")
        Dim grid As New DataGridView With {.AllowUserToAddRows = False}
        grid.Columns.Add("Parametre", "Paramètre") : grid.Columns.Add("Valeur", "Valeur")
        T.LoadRPTParams(-1, grid, tv, Cn(), T.enFormManager.frmPlanif)
        ' Parameters come back in the order of the Param lines in Ventes.rpt.
        Assert.Equal({"Client", "Montant"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray)
        oFile.Remove()
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ""CRFiles"" WHERE ""Code"" = " & sFile))
    End Sub

    <Fact>
    Public Sub P9_ExportWithEveryTabReadBack()
        Prepare()
        Dim sExport As String = NewExport(NewFile(NewTask("SCHED Exports"), "Ventes.rpt"), "Complet", "ventes_$[Client].html",
            Sub(e)
                e.IfRow = True : e.ParamsRPTSQL = "SELECT 1" : e.EmailSQL = "SELECT 2" : e.AttachmentsSQL = "SELECT 3"
                ' The four flags of each receiver are stored as text. True, False, True, False
                ' reads back as "1\0\1\0".
                e.Receivers.Add("manager", True, False, True, False) : e.Receivers.Add("e@x.fr", False, True, False, True)
                e.Emailer = "r@x.fr" : e.MailSubject = "V $[0]" : e.MailBody = "Bonjour" : e.MailBodyForceHTML = True
                e.ExportFormatType = clsExport.enExportFormat.HTML : e.ExportHTMLRefresh = 30 : e.ExportHTMLRefreshURL = "v.html"
                e.Printer = "Imp" : e.NumOfPrint = 2 : e.Attachments.Add(InDir("conditions.txt"))
                e.ScriptAfterSuccess = "ok" : e.ScriptAfterError = "ko" : e.ErrorsLoopActive = True : e.ErrorsLoopNbMax = 4 : e.ErrorsLoopMailAlert = "a@x.fr"
            End Sub)
        Dim r As New clsExport(sExport, Cn(), Manual)
        r.Load()
        ' MailBodyEncodingHTML was never set, so False is its value after the round trip, and
        ' Montant keeps NewExport's "125".
        Assert.Equal(String.Join("|", "Complet", CnxName, True, "SELECT 1", "SELECT 2", "SELECT 3", "r@x.fr", "V $[0]", "Bonjour", True, False,
                                 "HTML", "ventes_$[Client].html", 30, "v.html", "Imp", 2, InDir("conditions.txt"), "ok", "ko", True, 4, "a@x.fr", "125", "1\0\1\0", "0\1\0\1"),
                     String.Join("|", r.Name, r.CnxName, r.IfRow, r.ParamsRPTSQL, r.EmailSQL, r.AttachmentsSQL, r.Emailer, r.MailSubject, r.MailBody, r.MailBodyForceHTML, r.MailBodyEncodingHTML,
                                 r.ExportFormatType, r.ExportFileName, r.ExportHTMLRefresh, r.ExportHTMLRefreshURL, r.Printer, r.NumOfPrint, r.Attachments.lAttachments.Single,
                                 r.ScriptAfterSuccess, r.ScriptAfterError, r.ErrorsLoopActive, r.ErrorsLoopNbMax, r.ErrorsLoopMailAlert, r.ParamsRPT.GetValue("Montant"),
                                 r.Receivers.htEmailsValues("manager"), r.Receivers.htEmailsValues("e@x.fr")))
    End Sub

    <Fact>
    Public Sub P10_RunWritesThePdfMailsItWithTheAttachmentAndLogs()
        Prepare()
        Dim sPdf As String = InDir("out", "ventes_run_C001.pdf")
        ' The old PDF is deleted, so finding it afterwards proves this run wrote it. $[Client] in
        ' the name becomes C001.
        If File.Exists(sPdf) Then File.Delete(sPdf)
        Dim sExport As String = NewExport(NewFile(NewTask("SCHED Run"), "Ventes.rpt"), "Run", "ventes_run_$[Client].pdf",
            Sub(e)
                ' The receiver is the user code "manager", so the mail goes to the address seeded
                ' in Prepare.
                e.Receivers.Add("manager", False, True, False, False) : e.MailSubject = "Ventes $[Client]" : e.Attachments.Add(InDir("conditions.txt"))
            End Sub)
        Dim mails = WithSmtp(Sub() Run(sExport))
        ' The fake report writes its query rows into the output as text, so the customer name can
        ' be searched for.
        Assert.Contains("Dupont SA", File.ReadAllText(sPdf))
        For Each sPart In {"To: manager@sched.example", "Subject: Ventes C001", "ventes_run_C001.pdf", "conditions.txt"}
            Assert.Contains(sPart, mails.Single)
        Next
        Assert.Equal("Export effectué", Scalar("SELECT ""Details"" FROM ""Logs"" WHERE ""CRExportCode"" = " & sExport))
    End Sub

    <Fact>
    Public Sub P10_ExecuteAllWritesEachFormat()
        Prepare()
        Dim sFile As String = NewFile(NewTask("SCHED Formats"), "Ventes.rpt")
        Dim names = {"pdf", "doc", "xls", "rtf", "html", "2.xls", "csv"}
        For i As Integer = 0 To 6
            ' Format values 1 to 7 line up with names by index. Format 6 is written as "2.xls" but
            ' expected on disk as "2.xlsx".
            Dim f As clsExport.enExportFormat = i + 1
            NewExport(sFile, "Format " & f.ToString, "ventes_fmt." & names(i), Sub(e) e.ExportFormatType = f)
        Next
        ' a workbook named without extension gets its own
        NewExport(sFile, "Classeur sans extension", "ventes_classeur", Sub(e) e.ExportFormatType = clsExport.enExportFormat.ExcelWorkBook)
        Dim files = {"pdf", "doc", "xls", "rtf", "html", "2.xlsx", "csv"}.Select(Function(x) InDir("out", "ventes_fmt." & x)).Append(InDir("out", "ventes_classeur.xlsx")).ToArray
        ' Stale outputs are deleted, so each file checked below comes from this run.
        For Each sFileName In files.Where(Function(x) File.Exists(x)) : File.Delete(sFileName) : Next
        ' Sets ExeInThread to 0 whether or not Config already has a row.
        Sql("UPDATE ""Config"" SET ""ExeInThread"" = 0; INSERT INTO ""Config""(""ExeInThread"") SELECT 0 WHERE NOT EXISTS(SELECT 1 FROM ""Config"")")
        ' Job: as the button (Manual), but a failing task is logged, not shown
        T.executeAll(enExecMode.Job, Cn())
        For Each sFileName In files
            ' .xlsx output is not plain text, so only the other formats are checked for content.
            Assert.True(sFileName.EndsWith(".xlsx") OrElse File.ReadAllText(sFileName).Contains("C001"), sFileName)
        Next
        Assert.True(File.Exists(files.Last))
        ' The HTML export never set a refresh, and its page carries a refresh of 60.
        Assert.Contains("<META HTTP-EQUIV=""Refresh"" CONTENT=""60"">", File.ReadAllText(files(4)))
    End Sub

    <Fact>
    Public Sub P11_HistoryListsTheLogsOfTheExport()
        Prepare()
        Dim sExport As String = NewExport(NewFile(NewTask("SCHED Historique"), "Liste.rpt"), "Histo", "histo.pdf")
        Run(sExport)
        ' A DataGridView outside a form has no BindingContext, and without one, binding a data
        ' source produces no rows.
        Dim grid As New DataGridView With {.BindingContext = New BindingContext}
        T.LoadExportHistoric(CInt(sExport), grid, T.enFormManager.frmPlanif)
        Assert.Equal("Export effectué", grid.Rows(0).Cells("Details").Value)
        Assert.Equal("# Log", grid.Columns("Code").HeaderText)
    End Sub

    <Fact>
    Public Sub Rule_DueOrNotPerScheduleKind()
        Prepare()
        Dim sTask As String = NewTask("SCHED Echeances")
        Dim past As Date = Now.AddMinutes(-1)
        Dim n As Date = Nothing
        ' Kinds come in pairs, a due one then one not due. Interval 30: last run an hour ago
        ' versus 10 minutes ago. OneShot: today versus tomorrow. Day: run yesterday versus 5
        ' seconds ago. Week: every day versus none. Month: today's day versus tomorrow's. The hour
        ' is a minute in the past.
        Dim codes = {Plan(sTask, "30"), Plan(sTask, "30"), Plan(sTask, "OneShot", Now.ToString("dd/MM/yyyy"), past), Plan(sTask, "OneShot", Now.AddDays(1).ToString("dd/MM/yyyy"), past),
                     Plan(sTask, "Day", , past), Plan(sTask, "Day", , past), Plan(sTask, "Week", "1111111", past), Plan(sTask, "Week", "0000000", past),
                     Plan(sTask, "Month", Now.Day.ToString, past), Plan(sTask, "Month", Now.AddDays(1).Day.ToString, past)}
        Dim last = {Now.AddHours(-1), Now.AddMinutes(-10), n, n, Now.AddDays(-1), Now.AddSeconds(-5), n, n, n, n}
        Dim ran As String = ""
        For i As Integer = 0 To 9
            ' Only the listed last runs are written. The rest stay NULL, meaning never run.
            If last(i) <> n Then Sql("UPDATE ""Planifications"" SET ""LastExecution"" = @p0 WHERE ""Code"" = " & codes(i), last(i))
            Dim p As New clsPlanif(codes(i), Cn(), Manual)
            p.Load()
            ' The two-second margin counts a LastExecution stamped during Execute. NULL reads as
            ' 1900 and so gives "0".
            Dim before As Date = Now.AddSeconds(-2)
            p.Execute()
            ran &= If(CDate(Scalar("SELECT COALESCE(""LastExecution"", '1900-01-01') FROM ""Planifications"" WHERE ""Code"" = " & codes(i))) > before, "1", "0")
        Next
        ' Due, not due: interval, once, day, week, month
        Assert.Equal("1010101010", ran)
    End Sub

    <Fact>
    Public Sub Rule_ASequenceRunsItsExportsInItsOrder()
        Prepare()
        Dim sTask As String = NewTask("SCHED Sequence")
        Dim sFile As String = NewFile(sTask, "Liste.rpt")
        Dim a As String = NewExport(sFile, "A", "seq_a.pdf"), b As String = NewExport(sFile, "B", "seq_b.pdf")
        ' The sequence is b then a, the reverse of creation order, and 00:01 has already passed
        ' today.
        Dim p As New clsPlanif(Plan(sTask, "Day", , #12:01:00 AM#, Seq(b, a)), Cn(), Manual)
        p.Load()
        p.Execute()
        ' Logs ordered by their code follow insertion order, so b's log must come before a's.
        Assert.Equal(b & " " & a, Scalar("SELECT string_agg(CAST(""CRExportCode"" AS VARCHAR), ' ' ORDER BY ""Code"") FROM ""Logs"" WHERE ""CRExportCode"" IN (" & a & ", " & b & ")"))
    End Sub

    <Fact>
    Public Sub Rule_ErrorLoopBlocksAfterNErrorsAlertsThenResets()
        Prepare()
        ' This report queries a missing table, so every Execute throws.
        File.WriteAllLines(InDir("Casse.rpt"), {"Title=Casse", "Query=SELECT ""X"" FROM ""TABLE_ABSENTE"""})
        Dim sExport As String = NewExport(NewFile(NewTask("SCHED Boucle"), "Casse.rpt"), "Boucle", "casse.pdf",
            Sub(e)
                e.ErrorsLoopActive = True : e.ErrorsLoopNbMax = 2 : e.ErrorsLoopMailAlert = "alerte@sched.example"
            End Sub)
        Dim counters As New List(Of Integer)
        Dim mails = WithSmtp(Sub()
                                 For i As Integer = 1 To 3
                                     Dim e As New clsExport(sExport, Cn(), Manual)
                                     e.Load()
                                     Assert.ThrowsAny(Of Exception)(Sub() e.Execute())
                                     counters.Add(CInt(Scalar("SELECT ""ErrorsCounter"" FROM ""CRExports"" WHERE ""Code"" = " & sExport)))
                                 Next
                             End Sub)
        ' With a maximum of 2, the counter goes 1 then 2 and stays at 2 on the third run, which
        ' sends the single alert mail.
        Assert.Equal({1, 2, 2}, counters)
        Assert.True(clsExport.IsErrorsLoopBlocked(sExport))
        Assert.Contains("To: alerte@sched.example", mails.Single)
        ' Init resets the counter, which unblocks the export.
        Call New clsExport(sExport, Cn(), Manual).SetErrorsCounter(clsExport.en_SetErrorsCounterMode.Init)
        Assert.False(clsExport.IsErrorsLoopBlocked(sExport))
    End Sub

    <Fact>
    Public Sub Rule_OldAliasesAreRewritten()
        Prepare()
        Dim sExport As String = NewExport(NewFile(NewTask("SCHED Alias"), "Liste.rpt"), "Alias", "alias.pdf")
        ' Writes old $0/$1 aliases straight into the table, bypassing the library.
        Sql("UPDATE ""CRExports"" SET ""MailSubject"" = 'Facture $0 de $1', ""NameSave"" = 'f_$0.pdf' WHERE ""Code"" = " & sExport)
        ' What CheckAliasExports does for each export when the scheduler opens
        Dim e As New clsExport(sExport, Cn(), Manual)
        e.Load()
        ' Returns True when it rewrote something. After saving and reloading there is nothing left
        ' to rewrite, so it returns False.
        Assert.True(e.CheckAliasExport())
        e.Save()
        Assert.Equal("Facture $[0] de $[1]|f_$[0].pdf", Scalar("SELECT ""MailSubject"" || '|' || ""NameSave"" FROM ""CRExports"" WHERE ""Code"" = " & sExport))
        e.Load()
        Assert.False(e.CheckAliasExport())
    End Sub

End Class
