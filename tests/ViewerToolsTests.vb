Imports Xunit
Imports IXVINOR_ClassLib
Imports B1CrystalBox_Viewer
Imports B1_CrystalBox_Tools

''' <summary>
''' The viewer engine (command parsing, /ifrow, the logon of engine exports) and the creation and
''' upgrade of the parameters database. Reports are files of the Crystal stand-in; their query
''' runs on the local PostgreSQL.
''' </summary>
Public Class ViewerToolsTests

    ''' <summary>
    ''' Shared temporary folder for every test in the class; files written here keep the same names
    ''' and are overwritten on each run.
    ''' </summary>
    Private Shared ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ViewerToolsTests")
    ''' <summary>
    ''' Switches appended after a report path to replace its saved connection with the local
    ''' PostgreSQL logon; the leading space keeps them apart from the path they follow.
    ''' </summary>
    Private Const Logon As String = " /mode:MSSQL /setlogin:postgres /setpassword:postgres /setserver:127.0.0.1 /setdb:public"

    ''' <summary>
    ''' Runs once before any test, so Init has been called and Dir exists before a report file is
    ''' written.
    ''' </summary>
    Shared Sub New()
        B1CrystalBox_Tools.Init()
        IO.Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>A report with two parameters; its query returns one row, none for a negative amount</summary>
    Private Shared Function MakeReport() As String
        Dim sPath As String = IO.Path.Combine(Dir, "Etat.rpt")
        ' Each line is a key=value entry, and a bracketed header would open a subreport section. A
        ' Montant of -1 makes the WHERE false, so the query returns zero rows.
        IO.File.WriteAllLines(sPath, {"Title=Relevé", "Connection=127.0.0.1|public|postgres", "Param=Client|String", "Param=Montant|Number",
                                      "Query=SELECT {?Client} AS ""Client"", {?Montant} AS ""Montant"" WHERE {?Montant} >= 0"})
        Return sPath
    End Function

    <Fact>
    Public Sub ParseCommand_SplitsTheSwitchesClsExportWrites()
        ' The report path contains a space and an accent and still ends at the first switch.
        ' Values may hold spaces (password, subject), quoted parameter values keep an embedded
        ' /mode:x, and the {{ }} braces keep switch-like text in the body and attachment from
        ' being split.
        Dim cmd = CrystalBox_Viewer.ParseCommand("/data/Mes états/Etat.rpt /ifrow /mode:b1h /setlogin:sa /setpassword:p w /setserver:srv:30015 /setdb:SBO" &
            " /setparm:Client=""C /mode:x"" /setparm:Montant=""12"" /exportto:/data/out/Etat.pdf /mailto:a@x.fr /mailto:b@x.fr  /mailcc:c@x.fr " &
            " /subject:Relevé du mois /body:{{Bonjour /mailto:z@x.fr}} /mailfrom:d@x.fr /attachment:{{/data/pj 1.pdf}} /forcehtml /nb:0")
        Assert.Equal("/data/Mes états/Etat.rpt", cmd.ReportFile)
        Assert.True(cmd.IfRow AndAlso cmd.ForceHTML AndAlso Not cmd.AuthWin)
        ' The lowercase b1h given on the command comes back upper-cased as B1H.
        Assert.Equal({"B1H", "sa", "p w", "srv:30015", "SBO"}, {cmd.Mode, cmd.Login, cmd.Password, cmd.Server, cmd.DB})
        Assert.Equal({"Client=C /mode:x", "Montant=12"}, cmd.Params.Select(Function(p) p.Key & "=" & p.Value).ToArray)
        Assert.Equal("/data/out/Etat.pdf", cmd.ExportTo)
        Assert.Equal({"a@x.fr", "b@x.fr"}, cmd.MailTo.ToArray)
        Assert.Equal({"c@x.fr"}, cmd.MailCC.ToArray)
        Assert.Empty(cmd.MailCCi)
        Assert.Equal("Relevé du mois", cmd.Subject)
        Assert.Equal("Bonjour /mailto:z@x.fr", cmd.Body)
        Assert.Equal("d@x.fr", cmd.MailFrom)
        Assert.Equal({"/data/pj 1.pdf"}, cmd.Attachments.ToArray)
        ' The command passes /nb:0, yet the test expects a copy count of 1.
        Assert.Equal(1, cmd.NbCopies)
    End Sub

    <Fact>
    Public Sub DoExport_WithIfRowAndNoRow_ExportsNothing()
        Dim sPdf As String = IO.Path.Combine(Dir, "vide.pdf")
        ' Removing any earlier output means the final assertion reflects only this run.
        If IO.File.Exists(sPdf) Then IO.File.Delete(sPdf)
        ' Montant=-1 leaves the query empty, and /ifrow turns that empty result into the
        ' NORowFound status.
        Dim statut = CrystalBox_Viewer.DoExport(MakeReport() & " /ifrow" & Logon & " /setparm:Client=""Dupont"" /setparm:Montant=""-1"" /exportto:" & sPdf, False, Nothing, Nothing)
        Assert.Equal(CrystalBox_Viewer.enExportStatut.NORowFound, statut)
        ' With no row, no PDF is written.
        Assert.False(IO.File.Exists(sPdf))
    End Sub

    <Fact>
    Public Sub DoExport_WorkbookOfReportWithSubreport_TakesTheCommandLogonForBoth()
        ' saved connection: another base and a user without password, for the report and its subreport
        Dim sRpt As String = IO.Path.Combine(Dir, "Sous-etat.rpt")
        ' Both sections save pg_catalog and the user nobody, so a sheet showing public for each
        ' proves the command's /setdb and login reached the report and the subreport.
        IO.File.WriteAllLines(sRpt, {"Title=Principal", "Connection=127.0.0.1|pg_catalog|nobody", "Query=SELECT current_schema() AS ""Base""",
                                     "[Subreport Lignes]", "Connection=127.0.0.1|pg_catalog|nobody", "Query=SELECT current_schema() AS ""Base"""})
        ' The export is asked for with an .xls2 extension, but the test reads the result from the
        ' same name with .xlsx.
        Dim sFile As String = IO.Path.Combine(Dir, "out", "Sous-etat.xls2")
        Dim statut = CrystalBox_Viewer.DoExport(sRpt & Logon & " /exportto:" & sFile, False, Nothing, Nothing)
        ' When the export fails, LastErrorString is shown as the assertion message.
        Assert.True(statut = CrystalBox_Viewer.enExportStatut.FnctOK, CrystalBox_Viewer.LastErrorString)
        Using zip As New IO.Compression.ZipArchive(IO.File.OpenRead(IO.Path.ChangeExtension(sFile, ".xlsx"))),
              sheet As New IO.StreamReader(zip.GetEntry("xl/worksheets/sheet1.xml").Open())
            ' Two inline-string cells holding public are expected, one for the main report's row
            ' and one for the subreport's.
            Assert.Equal(2, Text.RegularExpressions.Regex.Matches(sheet.ReadToEnd(), "<t>public</t>").Count)
        End Using
    End Sub

    ''' <summary>The schema name is the program's constant: the test rebuilds IXVINOR_CrystalParams.</summary>
    <Fact>
    Public Sub CheckInstall_CreatesThenUpgradesTheParametersSchema()
        Dim sApp As String = B1CrystalBox_Tools.AppName
        ' These settings point the program's parameters database at the local server. The password
        ' is stored through StrCrypt with key K.
        Objets.GlobalSaveSetting(sApp, "Planification", "SQLServer", "127.0.0.1", Nothing)
        Objets.GlobalSaveSetting(sApp, "Planification", "ServerType", "HANADB", Nothing)
        Objets.GlobalSaveSetting(sApp, "Planification", "SQLShared", False, Nothing)
        Objets.GlobalSaveSetting(sApp, "Planification", "SQLLogin", "postgres", Nothing)
        Objets.GlobalSaveSetting(sApp, "Planification", "SQLPass", Objets.StrCrypt("postgres", B1CrystalBox_Tools.K), Nothing)
        Using cn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres")
            cn.Open()
            Dim exec = Function(sql As String) New Npgsql.NpgsqlCommand(sql, cn).ExecuteScalar()
            ' Dropping the schema first makes the next CheckInstall build it from nothing.
            exec("DROP SCHEMA IF EXISTS ""IXVINOR_CrystalParams"" CASCADE")
            Assert.True(B1CrystalBox_Tools.CheckInstall())

            ' An older schema: no ExeInThread column, no history function.
            exec("ALTER TABLE ""IXVINOR_CrystalParams"".""Config"" DROP COLUMN ""ExeInThread""")
            exec("DROP FUNCTION ""IXVINOR_CrystalParams"".""SYMETIX_B1CB_fnGetHistory""")
            ' The second call must detect the missing column and function and add them back.
            Assert.True(B1CrystalBox_Tools.CheckInstall())

            ' PostgreSQL returns COUNT(*) as bigint, which ExecuteScalar gives as a Long, hence
            ' 1L.
            Assert.Equal(1L, exec("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema = 'IXVINOR_CrystalParams' AND table_name = 'Config' AND column_name = 'ExeInThread'"))
            ' Sets the search path so the unqualified table and function names below resolve in
            ' the parameters schema.
            exec("SET search_path TO ""IXVINOR_CrystalParams"", public")
            ' Each insert returns its Code, and the next row takes that Code as its link: a task,
            ' then its file, then an export, then a log entry.
            Dim iTask = exec("INSERT INTO ""Tasks""(""Name"") VALUES('T') RETURNING ""Code""")
            Dim iFile = exec("INSERT INTO ""CRFiles""(""Name"", ""TaskCode"") VALUES('f.rpt', " & iTask & ") RETURNING ""Code""")
            Dim iExport = exec("INSERT INTO ""CRExports""(""Name"", ""CRFileCode"", ""DB"", ""CnxType"", ""IfRow"") VALUES('E', " & iFile & ", 'SBO', 1, 0) RETURNING ""Code""")
            exec("INSERT INTO ""Logs""(""CRExportCode"", ""Commande"", ""Details"") VALUES(" & iExport & ", 'cmd', 'Export effectué')")
            ' Reading the log's Details through the recreated history function, for this export's
            ' Code, shows that it works again.
            Assert.Equal("Export effectué", exec("SELECT ""Details"" FROM ""SYMETIX_B1CB_fnGetHistory""(" & iExport & ")"))
            ' Empties the four tables, starting with Logs, which refers to CRExports.
            exec("DELETE FROM ""Logs""; DELETE FROM ""CRExports""; DELETE FROM ""CRFiles""; DELETE FROM ""Tasks""")
        End Using
    End Sub

End Class
