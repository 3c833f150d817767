Imports Xunit
Imports LorriNo
Imports SAPbobsCOM
Imports T = LorriNo.SBOTools
Imports UI = SAPbouiCOM

' LorriNo's database jobs (S1-S7, S9-S11, S14, S16, S17) on the stand-ins, each on its own schemas.
<Collection("LorriNo")>
Public Class LorriNoDataTests
    Implements IDisposable

    ''' <summary>
    ''' Directory of the test assembly. Data files are found three levels above it under data, the
    ''' extension's version file is written into it, and its DLLs make up the extension's dependency
    ''' list.
    ''' </summary>
    Private Shared ReadOnly Dossier As String = IO.Path.GetDirectoryName(GetType(LorriNoDataTests).Assembly.Location)
    ''' <summary>
    ''' Snapshot of SBOTools' shared settings, taken each time a test instance is built. Dispose
    ''' writes the entries back by index, so this order must match the indexes 0 to 7 used there.
    ''' </summary>
    Private ReadOnly Avant As Object() = {T.SBOcomp, T.SQLSaveMode, T.LogInDB, T.LogInFile, T.LogLevel, T.LogFile, T.SBOapp, T.SBOforms}
    ''' <summary>
    ''' Timer that answers the dialogs opened by the code under test. WithEvents lets Reponse_Tick
    ''' handle its ticks.
    ''' </summary>
    Private WithEvents Reponse As Windows.Forms.Timer
    ''' <summary>
    ''' Number of AskSqlCon prompts answered so far in this test. It decides when the answer
    ''' switches from saving to cancelling.
    ''' </summary>
    Private Invites As Integer

    Public Sub New()
        ' xUnit builds a new instance for each fact, so this setup and the UI connection below run
        ' before every test.
        Environment.SetEnvironmentVariable("temp", IO.Path.GetTempPath().TrimEnd("/"c)) ' lue par SaveSettings
        Environment.SetEnvironmentVariable("SBO_DBUSERNAME", "postgres") : Environment.SetEnvironmentVariable("SBO_DBPASSWORD", "postgres")
        Assert.True(T.ConnectOnlyUI("0030"))
    End Sub

    ''' <summary>
    ''' Runs after every fact. The timer is stopped so it cannot act on a later test's dialogs, then
    ''' the ADO connection is cleared and the snapshot is restored, even if the test changed the
    ''' current company.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Reponse IsNot Nothing Then Reponse.Stop()
        T.ADO.ADOcnSBO = Nothing : T.SBOcomp = Avant(0) : T.SQLSaveMode = Avant(1)
        T.LogInDB = Avant(2) : T.LogInFile = Avant(3) : T.LogLevel = Avant(4) : T.LogFile = Avant(5) : T.SBOapp = Avant(6) : T.SBOforms = Avant(7)
    End Sub

    ' A company on a new schema; by default SBOTools' one, its SQL logon stored in it.
    Private Shared Function Societe(pSchema As String, Optional pCourante As Boolean = True) As Company
        ' Each test starts on an empty schema. The schema is dropped with everything in it before
        ' the company connects, so data left by an earlier run cannot change results.
        Dim cn As New ADODB.Connection With {.ConnectionString = "DRIVER={HDBODBC};SERVERNODE=127.0.0.1;UID=postgres;PWD=postgres"}
        cn.Open() : cn.Execute("DROP SCHEMA IF EXISTS """ & pSchema & """ CASCADE") : cn.Close()
        Dim c As New Company With {.Server = "127.0.0.1", .CompanyDB = pSchema, .UserName = "manager", .DbUserName = "postgres", .DbPassword = "postgres"}
        Assert.Equal(0, c.Connect())
        ' With pCourante False the company is kept apart from SBOTools, which
        ' CopiesABusinessPartner needs for the copy target.
        If Not pCourante Then Return c
        ' The ADO connection is cleared along with the company switch. The SQL logon is saved in
        ' the database, and RenamesASqlObjectInQueries reads it back from there.
        T.SBOcomp = c : T.ADO.ADOcnSBO = Nothing
        T.SQLSaveMode = T.enSQLSaveMode.Database : T.SQLLogin = "postgres" : T.SQLPassword = "postgres"
        Return c
    End Function

    ' A user table; fields alpha, numeric if ending with #.
    Private Shared Sub Table(pNom As String, ParamArray pChamps() As String)
        ' Each field is added on the table name with "@" in front, at size 30 whatever its type.
        ' For example, Table("LRN_ART", "Couleur", "Qte#") gives an alpha field Couleur and a
        ' numeric field Qte. Any failed Add fails the test.
        Dim oTable As UserTablesMD = T.SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        oTable.TableName = pNom : oTable.TableDescription = pNom : Assert.Equal(0, oTable.Add())
        For Each ch As String In pChamps
            Dim f As UserFieldsMD = T.SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            f.TableName = "@" & pNom : f.Name = ch.TrimEnd("#"c) : f.Description = f.Name : f.Size = 30
            If ch.EndsWith("#") Then f.Type = BoFieldTypes.db_Numeric
            Assert.Equal(0, f.Add())
        Next
    End Sub

    ' Columns pCols ("a:b") of pTable's rows: "a:b|a:b" in pOrder order.
    Private Shared Function Liste(pCols As String, pTable As String, Optional pOrder As String = "Code") As String
        ' Each column is cast to text, and NULL becomes an empty string. Columns are joined with
        ' ':' and rows with '|'. Example: "Code:U_Ville:U_Qte" on rows (1, Lyon, 3) and (2, Nice,
        ' NULL) gives "1:Lyon:3|2:Nice:". RollbackKeepsTheLog expects an empty table to give an
        ' empty string.
        Dim cols = pCols.Split(":"c).Select(Function(c) "COALESCE(CAST(""" & c & """ AS VARCHAR(254)), '')")
        Return T.GetSelect("SELECT STRING_AGG(" & String.Join(" || ':' || ", cols) & ", '|' ORDER BY """ & pOrder & """) FROM """ & pTable & """")
    End Function

    ' Rows from tests/data/lrn_donnees.sql ("job;statement").
    Private Shared Sub Donnees(pJob As String)
        ' Only lines that begin with the job name followed by a semicolon are run, with that
        ' prefix cut off. A "s1;" prefix therefore never matches lines of job s14. Example:
        ' "s7;INSERT ..." runs "INSERT ...".
        For Each l As String In IO.File.ReadAllLines(IO.Path.Combine(Dossier, "..", "..", "..", "data", "lrn_donnees.sql"))
            If l.StartsWith(pJob & ";") Then T.SQLExec(l.Substring(pJob.Length + 1))
        Next
    End Sub

    ' AskSqlCon gets jean / secret, other dialogs are closed.
    Private Sub Repondre()
        Reponse = New Windows.Forms.Timer With {.Interval = 200}
        Reponse.Start()
    End Sub

    ''' <summary>
    ''' Each tick handles only the first open form. The first three AskSqlCon prompts are filled in
    ''' and saved; from the fourth, the prompt is cancelled, so a prompt that keeps coming back
    ''' still ends. Any other form is closed.
    ''' </summary>
    Private Sub Reponse_Tick(sender As Object, e As EventArgs) Handles Reponse.Tick
        For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If TypeOf f Is AskSqlCon Then
                Invites += 1
                f.Controls.Find("tSQLLogin", True)(0).Text = "jean" : f.Controls.Find("tSqlPass", True)(0).Text = "secret"
                CType(f.Controls.Find(If(Invites > 3, "bAnnuler", "bSave"), True)(0), Windows.Forms.Button).PerformClick()
            Else
                f.Close()
            End If
            Exit For
        Next
    End Sub

    <Fact>
    Public Sub ConnectsAndFindsTheSecondLoginOnTheNextCall()
        ' T.Connect takes the DI company from the UI session, so SboGuiApi points at the new
        ' schema only for that call and is then set back. The assert also checks that the earlier
        ' company was closed.
        Dim c As Company = Societe("lrn_s1")
        Dim session As String = UI.SboGuiApi.CompanyDB
        UI.SboGuiApi.Server = "127.0.0.1" : UI.SboGuiApi.CompanyDB = "lrn_s1"
        Dim ok As Boolean = T.Connect("0030", True) ' DI par le contexte de la session UI
        UI.SboGuiApi.CompanyDB = session
        Assert.True(ok AndAlso T.SBOcomp.CompanyDB = "lrn_s1" AndAlso Not c.Connected) ' l'ancienne fermée
        ' ConnectSboAlt is called twice, yet only one prompt is expected. The first call asks for
        ' and keeps the login typed by the timer; the second finds it. So Invites stays 1, and the
        ' alternate company logs on with the typed user.
        T.CheckInstallSBOTALTCNXParams(False)
        Repondre()
        T.ConnectSboAlt("") : T.ConnectSboAlt("") ' retrouvée sans redemander
        Assert.Equal("1/jean@lrn_s1", Invites & "/" & T.SBOcomp_Alt.UserName & "@" & T.SBOcomp_Alt.CompanyDB)
    End Sub

    <Fact>
    Public Sub LogsUpToTheLogLevel()
        Societe("lrn_s3")
        ' InitLogTable must also create the index on the log table in this schema, which the count
        ' on SYS.OBJECTS checks.
        Assert.True(T.InitLogTable())
        Assert.Equal("1", T.GetSelect("SELECT COUNT(*) FROM ""SYS"".""OBJECTS"" WHERE ""OBJECT_NAME""='IXVINOR_ArchiveLog' AND ""SCHEMA_NAME""='lrn_s3'"))
        T.LogFile = IO.Path.GetTempFileName() : T.LogInDB = True : T.LogInFile = True : T.LogLevel = 2
        ' Worked example with LogLevel 2: the level-2 message is kept, the level-3 one is dropped,
        ' and the error is stored with level 0. Codes are zero-padded and numbered 1 and 2, so the
        ' dropped message takes no code.
        T.AddLog("écrite", 2) : T.AddLog("trop fine", 3) : T.AddLog("erreur", UI.BoStatusBarMessageType.smt_Error)
        Assert.Equal("00000001:écrite:2|00000002:erreur:0", Liste("Code:U_Details:U_Level", "@IXVINOR_SBOTLOG"))
        Dim lignes As String() = IO.File.ReadAllLines(T.LogFile)
        ' Only two lines reach the file. Each ends with the SBO user, the Windows user, the
        ' machine name and the message, separated by " - ".
        Assert.True(lignes.Length = 2 AndAlso lignes(0).EndsWith(" - manager - " & Environment.UserName & " - " & Environment.MachineName & " - écrite"))
        T.SaveSettings("LrnTests") : T.LogLevel = 9
        T.LoadSettings("LrnTests") : Assert.Equal(2, T.LogLevel)
        T.SQLExec("INSERT INTO ""@IXVINOR_SBOTLOGP"" (""Code"", ""Name"", ""U_LogLevel"") VALUES ('1', '1', 4)")
        T.LoadSettings("LrnTests") : Assert.Equal(4, T.LogLevel) ' la ligne * / * l'emporte
    End Sub

    <Fact>
    Public Sub RollbackKeepsTheLog()
        Societe("lrn_s4")
        T.InitLogTable()
        T.LogInDB = True : T.LogInFile = False : T.LogLevel = 5
        Table("LRN_TX")
        ' The count is taken before the transaction, so the check after the rollback shows that
        ' entries added during it were removed.
        Dim liens As Integer = T.colBackupLinkServiceContract.Count
        T.StartTransaction("essai")
        T.SQLExec("INSERT INTO ""@LRN_TX"" VALUES ('1', '1')")
        T.colBackupLinkServiceContract.Add("pendant")
        T.StatusBarSetText("erreur barre", UI.BoMessageTime.bmt_Short, UI.BoStatusBarMessageType.smt_Error)
        ' A second StartTransaction while one is open throws, and alerts stay disabled while the
        ' transaction is open.
        Assert.Throws(Of Exception)(Sub() T.StartTransaction()) : Assert.False(T.SBOapp.Company.EnableAlerts)
        ' After the rollback, the inserted row is gone and the collection is back to its earlier
        ' count. The log rows written meanwhile stay, in order, including the failed start.
        T.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, True, "Opération annulée")
        Assert.Equal("/" & liens, Liste("Code", "@LRN_TX") & "/" & T.colBackupLinkServiceContract.Count)
        Assert.Equal("Opération annulée/erreur barre", T.SBOapp.LastMessageBoxText & "/" & T.SBOapp.StatusBar.LastText)
        Assert.Equal("Début de transaction : essai|erreur barre|Tentative de début de transaction échouée : transaction déjà ouverte|Rollback DI effectué",
                     Liste("U_Details", "@IXVINOR_SBOTLOG"))
    End Sub

    <Fact>
    Public Sub ManagesUserTablesAndFields()
        Societe("lrn_s5")
        Table("LRN_ART", "Couleur", "Qte#")
        Dim ut As UserTable = T.SBOcomp.UserTables.Item("LRN_ART")
        ' Table names match regardless of case, and a field is found with or without its U_
        ' prefix.
        Assert.True(T.UDTExists("lrn_art") AndAlso T.UDFExists("@LRN_ART", "U_Qte") AndAlso T.UDFExists(ut, "Couleur"))
        ' @ ajouté aux seuls IXVINOR / OPT1
        Assert.False(T.UDTExists("LRN_AUTRE") OrElse T.UDFExists("@LRN_ART", "Prix") OrElse T.UDFExists("LRN_ART", "Qte") OrElse T.UDFExists(ut, "Prix"))
        Assert.Equal(0, T.CreateIndex("LRN_ART", "IDX1", "Couleur, Qte", True))
        Assert.True(T.IndexExists("LRN_ART", "IDX1") AndAlso Not T.IndexExists("LRN_ART", "IDX2"))
        ' The three return codes are summed so one assert checks they are all 0. The rename and
        ' resize then show in the descriptions and in the size going from 30 to 40, while the
        ' field keeps its name Couleur.
        Assert.Equal(0, T.RenameUDT("LRN_ART", "Articles") + T.RenameUDF("@LRN_ART", "Couleur", "Teinte") + T.ResizeUDF("@LRN_ART", "Couleur", 40))
        Assert.Equal("Articles/Teinte/40", T.GetUDTDescription("LRN_ART") & "/" & T.GetUDFDescription("@LRN_ART", "Couleur") & "/" & T.GetUDFSize("@LRN_ART", "Couleur"))
        Repondre()
        ' Adding the same valid value a second time returns False. ValidValueExists matches
        ' regardless of case, so "r" finds "R".
        Assert.True(T.DI.UserFields.AddValidValue("@LRN_ART", "Couleur", "R", "Rouge") AndAlso Not T.DI.UserFields.AddValidValue("@LRN_ART", "Couleur", "R", "Rouge"))
        Assert.True(T.ValidValueExists("@LRN_ART", "Couleur", "r") AndAlso Not T.ValidValueExists("@LRN_ART", "Couleur", "V"))
        T.DI.UserFields.Remove("@LRN_ART", "Qte") : Assert.Equal(0, T.RemoveUDF("@LRN_ART", "Couleur"))
        Assert.False(T.UDFExists("@LRN_ART", "Couleur") OrElse T.UDFExists("@LRN_ART", "Qte"))
        Assert.True(T.RemoveUDT("LRN_ART") = 0 AndAlso Not T.UDTExists("LRN_ART"))
    End Sub

    <Fact>
    Public Sub InstallsOnlyWhatIsMissing()
        Societe("lrn_s6")
        Dim fichier As String = IO.Path.Combine(Dossier, "..", "..", "..", "data", "lrn.o1umd")
        ' CheckInstall returns True when it installed something, and False on a second run when
        ' nothing is missing.
        Assert.True(T.CheckInstall(fichier, False, False))
        Assert.True(T.UDFExists("@LRN_UMD", "Stock") AndAlso T.UDFExists("OCRD", "LrnCateg") AndAlso T.IndexExists("LRN_UMD", "IDXVILLE"))
        Assert.True(T.ValidValueExists("@LRN_UMD", "Ville", "L") AndAlso T.GetUDFSize("@LRN_UMD", "Ville") = 30)
        Assert.False(T.CheckInstall(fichier, False, False))
        T.RemoveUDF("@LRN_UMD", "Stock")
        ' The manager can also run step by step: LoadDefs, then SearchWhatToDo to list what is
        ' missing, then DoWhatToDo to create it. With only Stock removed, it finds no table or
        ' index to create and one field, named "@Table.Field".
        Dim m As New T.DI.UserMetaDataDefinitionsManager : m.LoadDefs(fichier)
        Assert.True(m.SearchWhatToDo() AndAlso m.ColTablesToCreate.Count + m.ColIndexsToCreate.Count = 0)
        Assert.Equal({"@LRN_UMD.Stock"}, m.ColFieldsToCreate.Cast(Of String))
        m.DoWhatToDo() : Assert.True(T.UDFExists("@LRN_UMD", "Stock"))
        ' A field of the SQL settings table that is missing is added even though the table exists
        T.RemoveUDF("IXVINOR_SBOTSQL", "SQLPass")
        Assert.True(T.InitIXVINOR_SBOTSQL() AndAlso T.UDFExists("IXVINOR_SBOTSQL", "SQLPass"))
    End Sub

    <Fact>
    Public Sub RenamesASqlObjectInQueries()
        Societe("lrn_s7")
        ' SBOTools holds the password in clear, but the settings table does not store it as clear
        ' text.
        Assert.True(T.SQLPassword = "postgres" AndAlso T.GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""") <> "postgres") ' crypté
        Dim cn As ADODB.Connection = T.GetADOcnx()
        cn.Execute("CREATE VIEW ""LRN_V"" AS SELECT ""CardCode"" FROM ""OCRD""")
        Assert.True(T.SQL_ObjectExist("LRN_V", T.Sql_Object_Type.Vue))
        Assert.False(T.SQL_ObjectExist("LRN_V", T.Sql_Object_Type.Procedure) OrElse T.ADO.ColumnExists("lrn_s7", "OCRD", "LrnCol"))
        T.ADO.AddColumn("lrn_s7", "OCRD", "LrnCol", "NVARCHAR(12)")
        Assert.True(T.ADO.ColumnExists("lrn_s7", "OCRD", "LrnCol"))
        ' A saved query uses the view, so the rename must rewrite that query in OUQR.
        Assert.Equal(0, T.CheckFormatedSearch("LRN", "Clients", "SELECT * FROM ""LRN_V"" WHERE 1 = 1"))
        Table("LRN_PRM", "ReqSql")
        Donnees("s7")
        ' Portée : dans le dossier du programme
        Dim portee As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location), "RenameSQLObjectScope.xml")
        ' The scope file names the user table and field whose text the rename also rewrites,
        ' besides the saved queries. The Finally deletes it so that no other test runs with it.
        IO.File.WriteAllText(portee, "<S><B><Name>SBO</Name><Tables><T><Name>@LRN_PRM</Name><Fields><F>U_ReqSql</F></Fields></T></Tables></B></S>")
        Try
            T.ADO.RenameSQLObject("LRN_V", "LRN_VUE")
        Finally
            IO.File.Delete(portee)
        End Try
        Assert.True(T.ADO.ViewExists("lrn_s7", "LRN_VUE") AndAlso Not T.ADO.ViewExists("lrn_s7", "LRN_V"))
        Assert.Equal("SELECT * FROM ""LRN_VUE"" WHERE 1 = 1", Liste("QString", "OUQR", "QName"))
        Assert.Equal("SELECT * FROM LRN_VUE|SELECT * FROM LRN_VX", Liste("U_ReqSql", "@LRN_PRM"))
    End Sub

    <Fact>
    Public Sub ReadsSeriesUnitsAndPrices()
        Societe("lrn_s9")
        Donnees("s9")
        ' Series 13 is named for quotations, while for orders the helper gives "N/A".
        Assert.Equal("Devis/N/A", T.GetIntituleSerie(13, BoObjectTypes.oQuotations) & "/" & T.GetIntituleSerie(13, BoObjectTypes.oOrders))
        ' With True as second argument the unit is looked up with a pattern. A unit that is not
        ' found gives -1, and the price list is found by its name.
        Assert.Equal("3/-1/1", T.GetUnitCode("k%", True) & "/" & T.GetUnitCode("t") & "/" & T.GetListNum("Revendeur"))
        ' The price is formatted with the invariant culture, so the expected "8.25" holds on any
        ' machine culture.
        Assert.Equal("8.25/EUR", CDbl(T.GetItemPrice("A1", "C1")).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & T.GetItemDevise("A1"))
        ' GetCardName needs an instance. Recherche2SQL turns "*" into "%", wraps "_" as "[_]" and
        ' adds a trailing "%", so "dup*ont_1" gives "dup%ont[_]1%". SBOStr(2.5) gives "2,5".
        Assert.Equal("Un/dup%ont[_]1%/2,5", New T().GetCardName("C1") & "/" & T.Recherche2SQL("dup*ont_1") & "/" & T.SBOStr(2.5))
    End Sub

    <Fact>
    Public Sub ChecksAuthorizations()
        Societe("lrn_s10")
        Donnees("s10")
        ' The summed return codes must be 0. The third call reuses LRN_P1 with another name and a
        ' final True, and the listing then shows only that name, so the authorization was updated
        ' rather than added twice.
        Assert.Equal(0, T.CheckAuth("LRN_ROOT", "Racine", BoUPTOptions.bou_FullNone) + T.CheckAuth("LRN_P1", "Droit un", BoUPTOptions.bou_FullReadNone, "LRN_ROOT", "LRNFORM") +
                        T.CheckAuth("LRN_P1", "Autre nom", BoUPTOptions.bou_FullReadNone, , , True))
        Assert.Equal("Autre nom|Racine", Liste("Name", "OUPT", "AbsId"))
        Assert.Equal("Y", T.HasAuth("LRN_P1")) ' superutilisateur
        Table("LRN_AUT")
        ' For a user table, CheckAuth returns 0 when the table exists and -1 when it does not. The
        ' one it creates is linked to form type 11002.
        Assert.Equal("0/-1", T.CheckAuth("LRN_AUT", "LRN_ROOT") & "/" & T.CheckAuth("LRN_NON", "LRN_ROOT"))
        Assert.Equal("11002|LRNFORM", Liste("FormType", "UPT1", "AbsId"))
        ' Changing the company's user name makes the checks run for a user who is not a superuser.
        ' That user gets read-only on LRN_P1, no right on the root, and rights only on a table
        ' that exists.
        T.SBOcomp.UserName = "jean"
        Assert.Equal("boper_ReadOnly/N/Y/N", T.GetAuth("LRN_P1").ToString & "/" & T.HasAuth("LRN_ROOT") & "/" & T.HasAuthOnUDT("LRN_AUT") & "/" & T.HasAuthOnUDT("LRN_NON"))
        Assert.Equal(0, T.RemoveAuth("LRN_P1")) : Assert.Equal("Table LRN_AUT|Racine", Liste("Name", "OUPT", "AbsId"))
    End Sub

    <Fact>
    Public Sub LinksQueriesToFormFields()
        Societe("lrn_s11")
        Table("LRN_FS")
        ' Q1 is linked to form 139, item 4, column -1, by field 4; Q2 to the user table's form
        ' 11002 on column Name, not by field. Calling again for Q1 with other text returns 0 but
        ' keeps the first text, as the next listing shows.
        Assert.Equal(0, T.CheckFormatedSearch("LRN", "Q1", "SELECT 1 FROM DUMMY", "139", "4", , "4") + T.CheckFormatedSearch("LRN", "Q2", "SELECT 2 FROM DUMMY", "@LRN_FS", "Name"))
        Assert.Equal(0, T.CheckFormatedSearch("LRN", "Q1", "SELECT 11 FROM DUMMY"))
        Assert.Equal("SELECT 1 FROM DUMMY|SELECT 2 FROM DUMMY", Liste("QString", "OUQR", "QName"))
        Assert.Equal("139:4:-1:Y:4|11002:3:Name:N:", Liste("FormID:ItemID:ColID:ByField:FieldID", "CSHS", "IndexID"))
        Assert.Equal("0/Q2", T.UI.UserQueries.AssignFormatedSearch("Q2", "140", "4") & "/" & T.UI.UserQueries.GetAssignedFormatedSearchName("140", "4"))
    End Sub

    <Fact>
    Public Sub CopiesABusinessPartner()
        ' a is SBOTools' current company and b a second one on its own schema, so the copy crosses
        ' two databases.
        Dim a As Company = Societe("lrn_s14a"), b As Company = Societe("lrn_s14b", False)
        Dim bp As BusinessPartners = a.GetBusinessObject(BoObjectTypes.oBusinessPartners)
        bp.CardCode = "C100" : bp.CardName = "Dupont SA" : bp.Addresses.AddressName = "Siège" : bp.ContactEmployees.Name = "Marie"
        Assert.Equal(0, bp.Add()) : bp.GetByKey("C100")
        Assert.Equal(0, T.CopyBusinessPartner(bp, a, b).Add())
        Dim bp2 As BusinessPartners = b.GetBusinessObject(BoObjectTypes.oBusinessPartners)
        bp2.GetByKey("C100")
        bp.CardName = "Dupont et fils" : bp.Addresses.Add() : bp.Addresses.AddressName = "Usine"
        Assert.Equal(0, bp.Update()) : bp.GetByKey("C100")
        ' The update in a renames the partner and adds an address, so the two differ until
        ' UpdateBusinessPartner_Sequential applies the change to b. The reloaded copy then has the
        ' new name and two addresses, and the two compare equal.
        Assert.False(T.CompareSboObjectFromAnother(bp, bp2, "BusinessPartners"))
        T.UpdateBusinessPartner_Sequential(bp, bp2)
        Assert.Equal(0, T.LastErrorNum)
        bp2.GetByKey("C100")
        Assert.Equal("Dupont et fils/2", bp2.CardName & "/" & bp2.Addresses.Count)
        Assert.True(T.CompareSboObjectFromAnother(bp, bp2, "BusinessPartners"))
    End Sub

    <Fact>
    Public Sub UnlinksServiceContracts()
        Dim c As Company = Societe("lrn_s14")
        Donnees("s14") ' contrat 1 : SN-1 (liée), SN-2
        ' Group code given to the line while it is unlinked. The listing shows it there with an
        ' empty serial number; relinking restores the serial numbers and sets the group back to 0.
        T.oItemGroupsDeLink = 7
        Assert.True(T.UnLinkCustomerEquipmentCard(1))
        Assert.Equal("1::7", Liste("Line:InternalSN:ItmsGrpCod", "CTR1", "Line"))
        Assert.True(T.ReLinkCustomerEquipmentCard(1))
        Assert.Equal("1:SN-1:0|2:SN-2:0", Liste("Line:InternalSN:ItmsGrpCod", "CTR1", "Line"))
        Dim sc As ServiceContracts = c.GetBusinessObject(BoObjectTypes.oServiceContracts), carte As CustomerEquipmentCards = c.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        Assert.True(sc.GetByKey(1) AndAlso carte.GetByKey(1))
        ' Copies of contract 1 and equipment card 1 are added, so each table then holds 2 rows.
        Assert.Equal(0, T.CopyServiceContracts(sc).Add() + T.CopyCustomerEquipmentCards(carte).Add())
        Assert.Equal("2/2", T.GetSelect("SELECT COUNT(*) || '/' || (SELECT COUNT(*) FROM ""OCTR"") FROM ""OINS"""))
    End Sub

    <Fact>
    Public Sub MapsObjectTypesAndAddresses()
        Societe("lrn_s16")
        Donnees("s16")
        ' A DI object name maps to its type code (13), and an unknown name comes back unchanged.
        ' For type 2 the code given is returned as the key.
        Assert.Equal("13/inconnu/41/C1", T.GetObjectTypeFromStrings("OINVOICES") & "/" & T.GetObjectTypeFromStrings("inconnu") & "/" & T.GetObjectKeyFromStrings("23", "1001") & "/" & T.GetObjectKeyFromStrings("2", "C1"))
        Dim m As New T.DI.DIPropertyDBFieldNameMapping, fichier As String = IO.Path.GetTempFileName() & ".o1dimap"
        m.htDIObject_TableName("BusinessPartners") = "OCRD" : m.htDIObjectProperty_FieldName("BusinessPartners.ContactPerson") = "CntctPrsn"
        ' The mapping is saved to a file and read back, then used both ways: DI property to field,
        ' field to property, and object type 2 to its table.
        m.SaveFile(fichier) : m = New T.DI.DIPropertyDBFieldNameMapping(fichier)
        Assert.Equal("CntctPrsn/ContactPerson/OCRD", m.GetDBFieldName("BusinessPartners", "ContactPerson") & "/" & m.GetDIPropertyName("OCRD", "CntctPrsn") & "/" & m.GetTableNameFromObjectID(2))
        ' The expected description puts street, postcode with city, and country on separate lines.
        Assert.Equal("5 rue Neuve" & vbNewLine & "75001 PARIS" & vbNewLine & "France", T.GetAddressDescription("C1", "S", BoAddressType.bo_BillTo))
    End Sub

    <Fact>
    Public Sub InsertsInBulkAndLoadsAnExtension()
        Societe("lrn_s17")
        Table("LRN_BULK", "Ville", "Qte#")
        Dim im As New T.DI.UserTables.InsertManager("@LRN_BULK")
        ' Each Push queues a column list with its values, and #Q# is replaced in the queued values
        ' before the first Flush. The row with only U_Ville leaves U_Qte empty, and codes run 1,
        ' 2, 3 across both flushes.
        im.Push("""U_Ville"", ""U_Qte""", "'Lyon', #Q#") : im.Push("""U_Ville""", "'Nice'") : im.ReplaceInValues("#Q#", "3")
        im.Flush() : im.Push("""U_Ville""", "'Dax'") : im.Flush(True)
        Assert.Equal("1:Lyon:3|2:Nice:|3:Dax:", Liste("Code:U_Ville:U_Qte", "@LRN_BULK"))
        Using bom As New T.DI.BusinessObjectManager()
            Assert.True(CType(bom.GetBusinessObject(BoObjectTypes.oUserTables), UserTablesMD).GetByKey("LRN_BULK"))
        End Using
        ' ExtensionEssai, livrée depuis ce dossier
        Dim nom As String = GetType(ExtensionEssai).Assembly.GetName().Name, x64 As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/ZalteRen/x64/"
        ' Folders left by an earlier load of the extension are deleted, so it installs afresh.
        For Each d As String In {x64 & "Shared/" & nom.Replace(".", "_"), x64 & "LrnTests"}
            If IO.Directory.Exists(d) Then IO.Directory.Delete(d, True)
        Next
        ' Every DLL beside the tests goes into the list, except xUnit's and the extension's own.
        Dim deps = IO.Directory.GetFiles(Dossier, "*.dll").Where(Function(f) Not f.Contains("xunit") AndAlso Not f.Contains(nom))
        IO.File.WriteAllText(IO.Path.Combine(Dossier, nom & ".ver.xml"), "<Extension><Version>1.0</Version><FilesDependencies>" & String.Concat(deps.Select(Function(f) "<F>" & f & "</F>")) & "</FilesDependencies></Extension>")
        ' L'extension réabonne les gestionnaires de l'hôte : remis ensuite.
        Dim abonnes = GetType(UI.Application).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).ToDictionary(Function(f) f, Function(f) f.GetValue(T.SBOapp))
        Try
            Dim ext As clsExtensionBase = T.LoadExtension(nom, "ExtensionEssai", "LrnTests", Dossier), modif As Boolean
            Assert.True(ext.LoadFilter() AndAlso ext.CheckInstall(modif) AndAlso modif AndAlso T.UDTExists("LRN_EXT"))
        Finally
            For Each a In abonnes : a.Key.SetValue(T.SBOapp, a.Value) : Next
        End Try
    End Sub

End Class

' The extension loaded above, in its own AppDomain.
Public Class ExtensionEssai
    Inherits clsExtensionBase

    ''' <summary>
    ''' Returns True only when an ADO connection exists and the code runs outside the default
    ''' AppDomain. This shows the extension was loaded into a domain of its own.
    ''' </summary>
    Public Overrides Function LoadFilter() As Boolean
        Return adocnSBO IsNot Nothing AndAlso Not AppDomain.CurrentDomain.IsDefaultAppDomain()
    End Function

    ''' <summary>
    ''' Modif is True only when Add returns 0. On a schema where the table already exists, both
    ''' Modif and the result are False.
    ''' </summary>
    Public Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Dim oTable As UserTablesMD = sbocomp.GetBusinessObject(BoObjectTypes.oUserTables)
        oTable.TableName = "LRN_EXT" : oTable.TableDescription = "Table extension"
        Modif = oTable.Add() = 0
        Return Modif
    End Function
End Class
