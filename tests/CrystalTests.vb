Imports System.IO
Imports IXVINOR_CrystalInterface
Imports ICrystalReport = IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport
Imports Xunit

''' <summary>Jobs C1-C4: IxriNor's CrystalLibTools reached through IXVINOR_CrystalTools, on report files of the Crystal stand-in</summary>
Public Class CrystalTests

    ''' <summary>
    ''' A folder unique to each run holds every report and export of the class, so runs side by side
    ''' never share files; it is created lazily by Load.
    ''' </summary>
    Private Shared ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "crystaltests_" & Guid.NewGuid.ToString("N"))

    ' Two parameters (one optional) and a query; a subreport with its own parameter, linked by name; saved user without password
    Private Const RptClients As String = "Title=Clients
Connection=127.0.0.1|CRYSTAL_TESTS|nobody
Param=CardType|String
Param=MinBalance|Number|Optional
Query=SELECT ""CardCode"", ""Balance"" FROM ""OCRD""
Query=WHERE ""CardType"" = {?CardType} AND ({?MinBalance} IS NULL OR ""Balance"" >= {?MinBalance}) ORDER BY 1
[Subreport Contacts]
Connection=127.0.0.1|CRYSTAL_TESTS|nobody
Param=CardType|String
Param=Since|Date|Optional
Query=SELECT ""Name"" FROM ""OCPR"" WHERE ""CardCode"" LIKE {?CardType} || '%'"

    ''' <summary>
    ''' Runs once before the first test and rebuilds the schema from scratch, so the counts below
    ''' are fixed: three customers of type 'C' with balances 1500, 200 and 0, and one of type 'S'
    ''' with 50.
    ''' </summary>
    Shared Sub New()
        Using cn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres")
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("DROP SCHEMA IF EXISTS ""CRYSTAL_TESTS"" CASCADE; CREATE SCHEMA ""CRYSTAL_TESTS"";
                CREATE TABLE ""CRYSTAL_TESTS"".""OCRD"" (""CardCode"" varchar(15), ""CardType"" char(1), ""Balance"" numeric(19,6));
                INSERT INTO ""CRYSTAL_TESTS"".""OCRD"" VALUES ('C001', 'C', 1500), ('C002', 'C', 200), ('C003', 'C', 0), ('F001', 'S', 50);
                CREATE TABLE ""CRYSTAL_TESTS"".""OCPR"" (""CardCode"" varchar(15), ""Name"" varchar(50));
                INSERT INTO ""CRYSTAL_TESTS"".""OCPR"" VALUES ('C001', 'Jean Dupré'), ('F001', 'Paul Fournier');", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each call writes the text to a new uniquely named .rpt file; the folder is created first
    ''' because File.WriteAllText does not create missing folders.
    ''' </summary>
    Private Shared Function Load(sText As String) As ICrystalReport
        Directory.CreateDirectory(sDir)
        Dim sFile As String = Path.Combine(sDir, Guid.NewGuid.ToString("N") & ".rpt")
        File.WriteAllText(sFile, sText)
        Dim oEngine As ICrystalDefinition = IXVINOR_CrystalTools.Tools.getCrystalTools("B1-CrystalBoxTests")
        oEngine.SilentMode = True
        Return oEngine.loadreport(sFile)
    End Function

    <Fact>
    Public Sub ParamsListsMainReportParametersWithTypes()
        Dim oRpt As ICrystalReport = Load(RptClients)
        ' Only the main report's parameters are listed, in the order they are declared; the
        ' subreport's two are left out.
        Assert.Equal({"CardType", "MinBalance"}, oRpt.Params.Cast(Of String))
        Assert.Equal(ICrystalReport.en_ParamType.en_string, oRpt.ParamType("CardType"))
        ' A parameter declared as Number reports en_int.
        Assert.Equal(ICrystalReport.en_ParamType.en_int, oRpt.ParamType("MinBalance"))
        Assert.False(oRpt.IsOptionalParam("CardType"))
        Assert.True(oRpt.IsOptionalParam("MinBalance"))
        ' A report text holding a single Param line is enough to load.
        Assert.Equal(ICrystalReport.en_ParamType.en_date, Load("Param=Le|Date").ParamType("Le"))
        ' a subreport's parameter is not listed, but is still found by name
        Assert.Throws(Of Exception)(Function() oRpt.ParamType("Since"))
        ' True because Since is declared Optional in the subreport.
        Assert.True(oRpt.IsOptionalParam("Since"))
    End Sub

    <Theory>
    <InlineData("pdf", "%PDF-1.4")>
    <InlineData("xls", "<?xml")>
    <InlineData("doc", "{\rtf1")>
    <InlineData("rtf", "{\rtf1")>
    <InlineData("html", "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"">")>
    <InlineData("htm", "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 3.2 Final//EN"">")>
    Public Sub ExportWritesFileOfFormat(sExt As String, sHead As String)
        Dim oRpt As ICrystalReport = Load("Title=Facture" & vbLf & "Param=DocNum|Number")
        oRpt.ParamValue("DocNum") = 42
        ' The exports subfolder does not exist yet, so the export has to create it.
        Dim sFile As String = Path.Combine(sDir, "exports", "facture." & sExt)
        oRpt.ExportToFile(sFile)
        Dim sContent As String = File.ReadAllText(sFile)
        ' A leading U+FEFF is trimmed, so the head check holds whether or not the export writes a
        ' byte order mark.
        Assert.StartsWith(sHead, sContent.TrimStart(ChrW(&HFEFF)))
        Assert.Contains("Facture", sContent)
        Assert.Contains("42", sContent)
    End Sub

    <Fact>
    Public Sub ExportToABareFileNameWritesInTheCurrentFolder()
        Dim oRpt As ICrystalReport = Load("Title=Facture")
        Dim sName As String = "facture_" & Guid.NewGuid.ToString("N") & ".pdf"
        ' A bare name resolves against the current directory; the file is deleted afterwards so
        ' nothing is left there.
        oRpt.ExportToFile(sName)
        Assert.True(File.Exists(sName))
        File.Delete(sName)
    End Sub

    <Theory>
    <InlineData("facture.csv")>
    <InlineData("facture.xlsx")>
    Public Sub ExportRejectsOtherFormats(sName As String)
        Dim oRpt As ICrystalReport = Load("Title=Facture")
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() oRpt.ExportToFile(Path.Combine(sDir, sName)))
        Assert.Contains("n'est pas géré", ex.Message)
        ' The format is rejected before anything is written.
        Assert.False(File.Exists(Path.Combine(sDir, sName)))
    End Sub

    <Fact>
    Public Sub LogonIsAppliedToSubreports()
        Dim oRpt As ICrystalReport = Load(RptClients)
        oRpt.ParamValue("CardType") = "C"
        ' The saved connection has a user but no password, so counting fails until setLogon
        ' supplies one.
        Assert.ThrowsAny(Of Exception)(Sub() oRpt.getRowsCount())
        oRpt.setLogon("127.0.0.1:30015", "CRYSTAL_TESTS", "postgres", "postgres")
        Dim sFile As String = Path.Combine(sDir, "clients.html")
        oRpt.ExportToFile(sFile)
        Dim sHtml As String = File.ReadAllText(sFile)
        ' CardType 'C' keeps C001 to C003; the subreport's LIKE 'C%' keeps only the contact of
        ' C001, so the supplier's contact is absent.
        Assert.Contains("<td>C002</td>", sHtml)
        Assert.Contains("<td>Jean Dupr&#233;</td>", sHtml)
        Assert.DoesNotContain("Paul", sHtml)
    End Sub

    <Fact>
    Public Sub HanaLogonOnTenantServerReplacesConnectionString()
        Dim oRpt As ICrystalReport = Load(RptClients)
        oRpt.ReplaceConType = ICrystalReport.en_ReplaceConType.all
        oRpt.setLogon("NDB@127.0.0.1:30013", "CRYSTAL_TESTS", "postgres", "postgres", ICrystalReport.en_ModeCnx.SAPHANA)
        oRpt.ParamValue("CardType") = "S"
        ' CardType 'S' matches only F001.
        Assert.Equal(1, oRpt.getRowsCount())
    End Sub

    <Fact>
    Public Sub RowsCountFollowsParameters()
        Dim oRpt As ICrystalReport = Load(RptClients)
        oRpt.setLogon("127.0.0.1", "CRYSTAL_TESTS", "postgres", "postgres")
        ' CardType is not optional, so counting without it fails.
        Assert.Equal("Missing parameter values.", Assert.ThrowsAny(Of Exception)(Sub() oRpt.getRowsCount()).Message)
        oRpt.ParamValue("CardType") = "C"
        Assert.Equal(3, oRpt.getRowsCount())
        oRpt.ParamValue("MinBalance") = 100
        ' MinBalance 100 keeps balances 1500 and 200 and drops 0, giving 2.
        Assert.Equal(2, oRpt.getRowsCount())
        oRpt.ParamValue("MinBalance") = Nothing
        ' With MinBalance set to Nothing, the IS NULL branch of the query is true again, giving
        ' back all 3.
        Assert.Equal(3, oRpt.getRowsCount())
        ' Setting a parameter the report does not declare throws.
        Assert.Throws(Of Exception)(Sub() oRpt.ParamValue("Inconnu") = 1)
    End Sub

    <Fact>
    Public Sub PrintToWritesPrinterCopiesAndRowsToSpool()
        Dim sSpool As String = Path.Combine(sDir, "spool")
        ' The variable is set for the whole process before printing, so the spool files land in
        ' this run's folder.
        Environment.SetEnvironmentVariable("CRYSTAL_SPOOL_DIR", sSpool)
        Dim oRpt As ICrystalReport = Load(RptClients)
        oRpt.setLogon("127.0.0.1", "CRYSTAL_TESTS", "postgres", "postgres")
        oRpt.ParamValue("CardType") = "C"
        ' With True as the second argument the call throws; the call below passes False and 3
        ' copies and prints.
        Assert.Throws(Of Exception)(Function() oRpt.PrintTo("Compta", True))
        Assert.True(oRpt.PrintTo("Compta", False, 3))
        ' Single also checks that exactly one spool file exists after the first print.
        Dim sPrinted As String = File.ReadAllText(Directory.GetFiles(sSpool).Single)
        Assert.Contains("Printer: Compta", sPrinted)
        Assert.Contains("Copies: 3", sPrinted)
        Assert.Contains("C003", sPrinted)
        ' no rows but a subreport: printed; no rows and no subreport: nothing printed
        oRpt.ParamValue("CardType") = "X"
        Assert.True(oRpt.PrintTo("Compta"))
        Assert.False(Load("Title=Vide").PrintTo("Compta"))
        ' Two files: the first print and the one for 'X'; the empty report wrote none.
        Assert.Equal(2, Directory.GetFiles(sSpool).Length)
    End Sub

End Class
