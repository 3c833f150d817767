Imports Xunit
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools

Public Class ClassLibTests

    <Fact>
    Public Sub CyclicScheduleIsDueOnceItsIntervalHasElapsed()
        Dim ep As New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Cyclic, .ExecIntervalType = ExecutionProperties.Interval_Type.Minutes, .FreqScan = 5}
        Assert.True(ep.isExecutable) ' jamais exécutée
        ep.LastExecution = Now.AddMinutes(-6)
        Assert.True(ep.isExecutable)
        ep.LastExecution = Now.AddMinutes(-2)
        Assert.False(ep.isExecutable)
        ep.ExecIntervalType = ExecutionProperties.Interval_Type.Hours
        ep.LastExecution = Now.AddMinutes(-6)
        Assert.False(ep.isExecutable)
    End Sub

    <Theory>
    <InlineData(ExecutionProperties.Planif_Type.Day, Nothing, Nothing)>
    <InlineData(ExecutionProperties.Planif_Type.OneShot, "today", "tomorrow")>
    <InlineData(ExecutionProperties.Planif_Type.Week, "todayName", "tomorrowName")>
    <InlineData(ExecutionProperties.Planif_Type.Month, "todayNumber", "tomorrowNumber")>
    Public Sub PlanifiedScheduleIsDueOnItsDayAfterItsTimeAndOnlyOnce(ByVal pType As ExecutionProperties.Planif_Type, ByVal pDueDay As String, ByVal pOtherDay As String)
        Dim jours As String() = {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}
        Dim day As Func(Of String, String) = Function(s) If(s Is Nothing, Nothing, If(s.StartsWith("today"), DayText(s, Today, jours), DayText(s, Today.AddDays(1), jours)))
        ' 00:00 est toujours passée aujourd'hui.
        Dim ep As New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Planified, .ExecPlanifType = pType, .ExecPlanifDay = day(pDueDay), .PlanifTime = "00:00"}
        Assert.True(ep.isExecutable)
        ep.LastExecution = Now
        Assert.False(ep.isExecutable) ' déjà exécutée depuis l'heure prévue
        If pOtherDay IsNot Nothing Then
            ep.LastExecution = Nothing
            ep.ExecPlanifDay = day(pOtherDay)
            Assert.False(ep.isExecutable)
        End If
    End Sub

    Private Shared Function DayText(ByVal pKind As String, ByVal pDate As Date, ByVal pJours As String()) As String
        If pKind.EndsWith("Name") Then Return pJours(pDate.DayOfWeek)
        If pKind.EndsWith("Number") Then Return pDate.Day.ToString
        Return CStr(pDate)
    End Function

    <Fact>
    Public Sub StrCleanEscapesQuotesAndStrCryptRoundTrips()
        Assert.Equal("l''été", Objets.StrClean("l'été", False))
        Dim sCrypted As String = Objets.StrCrypt("mot d'passe é", "clé")
        Assert.DoesNotContain("passe", sCrypted)
        Assert.Equal("mot d'passe é", Objets.StrDecrypt(sCrypted, "clé", False))
        Assert.Equal("", Objets.StrDecrypt(sCrypted, "autre clé", False))
        Assert.Equal("", Objets.StrDecrypt(Objets.StrCrypt(""), , False))
    End Sub

    <Fact>
    Public Sub SQLObjectIsFoundAndReplacedOnlyAsAWholeName()
        Assert.True(ExistsSQLObjectInReqSql("SELECT ""fnPrix""(1), dbo.fnPrix(2) FROM DUMMY", "FNPRIX"))
        Assert.False(ExistsSQLObjectInReqSql("SELECT fnPrixHT(1), x_fnPrix FROM DUMMY", "fnPrix"))
        Assert.Equal("SELECT fnTarif(1), fnPrixHT(2)", ReplaceSQLObjectInReqSql("SELECT fnPrix(1), fnPrixHT(2)", "fnPrix", "fnTarif"))
    End Sub

    <Fact>
    Public Sub CatalogueAndQueryToDataTableOnHanaReplacement()
        Const Schema As String = "ClassLibTests"
        Dim hana As en_DataServerTypes = en_DataServerTypes.dst_HANADB
        Dim cn As New ADODB.Connection With {.ConnectionString = GetConnectionStringFromParameters("127.0.0.1", hana, "postgres", "postgres", False)}
        cn.Open()
        cn.Execute("DROP SCHEMA IF EXISTS """ & Schema & """ CASCADE")
        Assert.False(DataBaseExists(cn, Schema, hana))
        CreateDataBase(cn, Schema, True, "")
        Assert.True(DataBaseExists(cn, Schema, hana))
        cn.Execute("SET SCHEMA """ & Schema & """")
        cn.Execute("CREATE COLUMN TABLE ""Logs""(""Code"" INT, ""Commande"" NVARCHAR(100))")
        Assert.True(TableExists(cn, Schema, "Logs", hana))
        Assert.False(TableExists(cn, Schema, "Config", hana))
        Assert.Equal(100, ColumnSize(cn, Schema, "Logs", "Commande", hana))

        Assert.False(ColumnExists(cn, Schema, "Logs", "Details", hana))
        AddColumn(cn, Schema, "Logs", "Details", "NVARCHAR(4000) NULL", hana)
        Assert.True(ColumnExists(cn, Schema, "Logs", "Details", hana))
        Assert.Equal(4000, ColumnSize(cn, Schema, "Logs", "Details", hana))

        cn.Execute("INSERT INTO ""Logs"" VALUES (1, 'l''export', NULL), (2, NULL, 'ok')")
        Dim dt As DataTable = QueryToDataTable(cn, "SELECT * FROM ""Logs"" ORDER BY ""Code""", "Logs")
        Assert.Equal("Logs", dt.TableName)
        Assert.Equal({"Code", "Commande", "Details"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(GetType(Integer), dt.Columns("Code").DataType)
        Assert.Equal(GetType(String), dt.Columns("Details").DataType)
        Assert.Equal("l'export", dt.Rows(0)("Commande"))
        Assert.True(IsDBNull(dt.Rows(1)("Commande")))
        Assert.Equal(0, QueryToDataTable("SELECT * FROM ""Logs"" WHERE ""Code"" = 3", cn).Rows.Count)

        ' Fonction écrite en PostgreSQL, le serveur qui remplace HANA ici.
        cn.Execute("CREATE FUNCTION """ & Schema & """.""fnPrix""(a int, b int) RETURNS int LANGUAGE sql AS 'SELECT a + b'")
        Assert.True(FunctionExists(cn, Schema, "fnPrix", hana))
        Assert.False(FunctionExists(cn, Schema, "fnPrixHT", hana))
        Assert.Equal({"a", "b"}, GetParametersOfFunction(cn, Schema, "fnPrix", hana))
        Assert.Contains("fnPrix", ObjectDefinition(cn, Schema, "fnPrix", hana))
        DropFunction(cn, Schema, "fnPrix", hana)
        Assert.False(FunctionExists(cn, Schema, "fnPrix", hana))
        cn.Execute("DROP SCHEMA """ & Schema & """ CASCADE")
        cn.Close()
    End Sub

End Class
