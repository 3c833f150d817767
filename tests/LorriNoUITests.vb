Imports Xunit
Imports LorriNo
Imports SAPbouiCOM
Imports B1 = SAPbobsCOM

' LorriNo's SAP screen side (S12, S13, S15, S21) on the UI and DI stand-ins; company lorrino_ui.
' SBOTools and the client are one per process: LorriNo test classes share one collection.
<Collection("LorriNo")>
Public Class LorriNoUITests

    ''' <summary>
    ''' Built once, the first time the class is used: Connecte connects, seeds the rows and writes
    ''' the form file. Every test then shares that one client and the same seeded data. If Connecte
    ''' throws, the shared initializer fails and every test in the class reports it.
    ''' </summary>
    Private Shared ReadOnly App As Application = Connecte()
    ''' <summary>
    ''' Connecte writes this file under the application's base directory, overwriting it on each
    ''' run. FormTest.Load and FormKeepsUserGeometryAndMenus load it by this bare name.
    ''' </summary>
    Private Const Fichier As String = "LUITST.srf"

    Private Shared Function Connecte() As Application
        ' The database credentials and the client's server, company and user are all set before
        ' SBOTools.Connect is called; the SQL login is only assigned after a successful connect.
        Environment.SetEnvironmentVariable("SBO_DBUSERNAME", "postgres")
        Environment.SetEnvironmentVariable("SBO_DBPASSWORD", "postgres")
        SboGuiApi.Server = "127.0.0.1" : SboGuiApi.CompanyDB = "lorrino_ui" : SboGuiApi.UserName = "manager"
        ' A failed connect raises an exception carrying SBOTools.LastErrorString, so the reason
        ' shows in the type initializer failure.
        If Not SBOTools.Connect("0030002C0030") Then Throw New Exception(SBOTools.LastErrorString)
        SBOTools.SQLLogin = "postgres" : SBOTools.SQLPassword = "postgres"
        SBOTools.InitLogTable()
        ' The user table and its Ville field are created only when the table is missing, so a
        ' rerun against the same company reuses them. Add must return 0 or setup stops on the
        ' assertion.
        If Not SBOTools.UDTExists("LUI_CLI") Then
            Dim oUT As B1.UserTablesMD = Objet(B1.BoObjectTypes.oUserTables)
            oUT.TableName = "LUI_CLI" : oUT.TableDescription = "Clients test" : Assert.Equal(0, oUT.Add())
            ' The field gets two valid values: P with Paris and L with Lyon.
            ' GridDataTablesAndCombos counts exactly these two, and the search window selects L.
            Champ("@LUI_CLI", "Ville", "P", "Paris", "L", "Lyon")
        End If
        ' Champ with no value pairs skips its loop, so this QUT1 field is a plain alphanumeric
        ' field without valid values.
        If Not SBOTools.UDFExists("QUT1", "IXVINOR_BDT_TYPE") Then Champ("QUT1", "IXVINOR_BDT_TYPE")
        ' The company row is inserted only when OADM is empty, so repeated runs keep a single row.
        If SBOTools.GetSelect("SELECT COUNT(*) FROM ""OADM""") = "0" Then SBOTools.SQLExec("INSERT INTO ""OADM"" (""CompnyName"") VALUES ('Société Démo')")
        ' Customers LUI1 and LUI2 are deleted and reinserted; Devis uses LUI1 and
        ' QuotationSuperUpdate_ByDocEntry moves a copy to LUI2.
        SBOTools.SQLExec("DELETE FROM ""OCRD"" WHERE ""CardCode"" LIKE 'LUI%'")
        SBOTools.SQLExec("INSERT INTO ""OCRD"" (""CardCode"", ""CardName"") VALUES ('LUI1', 'Un'), ('LUI2', 'Deux')")
        ' Emptying the table and inserting three fixed rows makes codes 00000001 to 00000003
        ' known. AutoManageSavesLoadsAndBrowses therefore expects its Save to produce 00000004.
        ' The third value fills Ville, giving P, L, P.
        SBOTools.SQLExec("DELETE FROM ""@LUI_CLI""")
        SBOTools.SQLExec("INSERT INTO ""@LUI_CLI"" VALUES ('00000001', 'Alpha', 'P'), ('00000002', 'Beta', 'L'), ('00000003', 'Gamma', 'P')")
        Dim sDS As String = "", sItems As String = ""
        ' Code, Name, Ville and Opt each become a user data source of size 50. Opt is bound by
        ' both option buttons, so they share one value.
        For Each s As String In {"Code", "Name", "Ville", "Opt"}
            sDS &= "<datasource uid=""" & s & """ type=""9"" size=""50""/>"
        Next
        ' Each spec reads uid;type;attributes of specific;bound alias. For example,
        ' o1;122;val_on="A";Opt gives uid o1, type 122, the attribute val_on="A" and a binding to
        ' Opt. ck;121 has neither attributes nor a binding.
        For Each s As String In {"tCode;16;;Code", "tName;16;;Name", "cVille;113;;Ville", "lib;8;caption=""Libellé""", "ck;121", "o1;122;val_on=""A"";Opt", "o2;122;val_on=""B"";Opt", "grid;128;DataTable=""dt"" SelectionMode=""1""", "1;4", "2;4"}
            ' Two separators are appended so that short specs still split into at least four
            ' parts. For example, 1;4 becomes 1;4;; and splits to {"1","4","",""}, so v(2) and
            ' v(3) never go out of range.
            Dim v() As String = (s & ";;").Split(";"c)
            ' An empty fourth part leaves the item unbound. Otherwise a databind to the user data
            ' source of that alias is written, with an empty table name.
            sItems &= "<item uid=""" & v(0) & """ type=""" & v(1) & """><specific " & v(2) & ">" & If(v(3) = "", "", "<databind databound=""1"" table="""" alias=""" & v(3) & """/>") & "</specific></item>"
        Next
        ' The form has FormType LUITST and an empty uid. Besides the four sources above, it
        ' declares the grid's data table dt and the Mt source.
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Fichier), "<Application><forms><action type=""add""><form FormType=""LUITST"" uid="""" BorderStyle=""0"" left=""0"" top=""0"" client_width=""400"" client_height=""300"">" &
            "<datasources><DataTables><DataTable Uid=""dt""/></DataTables><userdatasources><action type=""add"">" & sDS & "<datasource uid=""Mt"" type=""6""/></action></userdatasources></datasources>" &
            "<items><action type=""add"">" & sItems & "</action></items></form></action></forms></Application>")
        ' The tests drive the client through the Application that SBOTools exposes after
        ' connecting.
        Return SBOTools.SBOapp
    End Function

    ''' <summary>
    ''' The result is returned as Object, and callers assign it straight to a typed DI variable
    ''' through late-bound conversion.
    ''' </summary>
    Private Shared Function Objet(pType As B1.BoObjectTypes) As Object
        Return SBOTools.SBOcomp.GetBusinessObject(pType)
    End Function

    ''' <summary>
    ''' pValeurs holds value and description pairs. The first pair fills the current valid value
    ''' line; each later pair first adds a line. For example, P, Paris, L, Lyon writes P/Paris at
    ''' i=0, then at i=2 adds a line and writes L/Lyon. An odd count throws on pValeurs(i+1).
    ''' </summary>
    Private Shared Sub Champ(pTable As String, pNom As String, ParamArray pValeurs() As String)
        Dim oUF As B1.UserFieldsMD = Objet(B1.BoObjectTypes.oUserFields)
        oUF.TableName = pTable : oUF.Name = pNom : oUF.Description = pNom : oUF.Type = B1.BoFieldTypes.db_Alpha : oUF.Size = 20
        For i As Integer = 0 To pValeurs.Length - 1 Step 2
            If i > 0 Then oUF.ValidValues.Add()
            oUF.ValidValues.Value = pValeurs(i) : oUF.ValidValues.Description = pValeurs(i + 1)
        Next
        ' Creation must return 0, or the calling setup fails.
        Assert.Equal(0, oUF.Add())
    End Sub

    ''' <summary>A form of an add-on: it notes the events it receives.</summary>
    Private Class FormTest
        Inherits clsSBOForms
        ''' <summary>
        ''' Events are appended in arrival order, and EventsReachRegisteredForm compares the whole
        ''' list against it.
        ''' </summary>
        Public Recus As New List(Of String)
        ''' <summary>
        ''' pFormUID is ignored: each instance loads a new form from the shared file and keeps its
        ''' uid in FormUID.
        ''' </summary>
        Public Overrides Function Load(Optional pFormUID As String = "") As String
            FormUID = SBOTools.UI.Forms.LoadFromXML(Fichier)
            Return FormUID
        End Function
        Public Overrides Sub ItemEvent(ByRef e As Object, ByRef b As Boolean)
            ' On the before phase of a grid click, the whole event goes to SBOTools.SelectGridRow,
            ' so the row and modifiers of the clicks in GridRowsSelection reach it.
            If e.ItemUID = "grid" AndAlso e.BeforeAction AndAlso e.EventType = BoEventTypes.et_CLICK Then SBOTools.SelectGridRow(SBOForm.Items.Item("grid").Specific, e)
            ' Only after-phase item events are recorded, so each item event appears once in Recus.
            If Not e.BeforeAction Then Recus.Add("Item " & e.ItemUID & " " & e.EventType.ToString)
        End Sub
        Public Overrides Sub FormDataEvent(ByRef e As Object, ByRef b As Boolean)
            If Not e.BeforeAction Then Recus.Add("Data " & e.EventType.ToString)
        End Sub
        ''' <summary>
        ''' Menu and right-click events are recorded on their before phase, the opposite of item and
        ''' data events.
        ''' </summary>
        Public Overrides Sub MenuEvent(ByRef e As Object, ByRef b As Boolean)
            If e.BeforeAction Then Recus.Add("Menu " & e.MenuUID)
        End Sub
        Public Overrides Sub RightClickEvent(ByRef e As Object, ByRef b As Boolean)
            If e.BeforeAction Then Recus.Add("Droit " & e.ItemUID)
        End Sub
        Public Overrides Sub PickerEvent(pItemUID As String, pColUID As String, pRowUID As String)
            ' Recorded unconditionally. In EventsReachRegisteredForm, Picker tCode comes before
            ' the after-phase et_PICKER_CLICKED item event.
            Recus.Add("Picker " & pItemUID)
        End Sub
    End Class

    Private Shared Function Ouvre(Optional pTable As String = "") As FormTest
        ' The client's event filter is cleared before the new form is registered.
        App.SetFilter(Nothing)
        Ouvre = New FormTest
        ' pTable is empty except in AutoManageSavesLoadsAndBrowses, which passes @LUI_CLI and then
        ' uses oForm.AutoManage.
        SBOTools.UI.Forms.Add(Ouvre, True, True, pTable)
    End Function

    Private Shared Function Grille(pForm As FormTest) As Grid
        Return pForm.SBOForm.Items.Item("grid").Specific
    End Function

    ' S13, S21: the client's events reach the form registered in UI.Forms.
    <Fact>
    Public Sub EventsReachRegisteredForm()
        ' The expected list traces the calls in order: a click on ck yields et_CLICK then
        ' et_ITEM_PRESSED, then come the menu, the data load, the right click on tName and the
        ' picker.
        Dim oForm As FormTest = Ouvre()
        oForm.SBOForm.Items.Item("ck").Click()
        App.ActivateMenuItem("1281")
        App.SendFormDataEvent(oForm.FormUID, BoEventTypes.et_FORM_DATA_LOAD)
        oForm.SBOForm.Items.Item("tName").Click(BoCellClickType.ct_Right)
        App.SendItemEvent(oForm.FormUID, "tCode", BoEventTypes.et_PICKER_CLICKED)
        Assert.Equal({"Item ck et_CLICK", "Item ck et_ITEM_PRESSED", "Menu 1281", "Data et_FORM_DATA_LOAD", "Droit tName", "Picker tCode", "Item tCode et_PICKER_CLICKED"}, oForm.Recus)
        oForm.Close()
    End Sub

    ' S13: a form loaded from its XML file comes back where its user left it; menus.
    <Fact>
    Public Sub FormKeepsUserGeometryAndMenus()
        ' This form is loaded directly through LoadFromXML without a FormTest, so no add-on form
        ' handles its events.
        Dim oForm As Form = App.Forms.Item(SBOTools.UI.Forms.LoadFromXML(Fichier))
        ' Random.Next excludes its upper bound, so left is 10 to 499. This makes a match with a
        ' position saved by an earlier run unlikely.
        Dim iLeft As Integer = New Random().Next(10, 500)
        oForm.Left = iLeft : oForm.Top = 33
        ' The position is saved under the product name and form uid before closing. The reloaded
        ' form must come back with left iLeft and top 33.
        SBOTools.FormSaveSettings(My.Application.Info.ProductName, oForm.UniqueID)
        oForm.Close()
        oForm = App.Forms.Item(SBOTools.UI.Forms.LoadFromXML(Fichier))
        Assert.Equal({iLeft, 33}, {oForm.Left, oForm.Top})
        oForm.Close()
        Dim oModules As Menus = App.Menus.Item("43520").SubMenus
        ' LUI_M is added, disabled and checked through App.Menus, then removed, so a later run can
        ' add it again.
        SBOTools.UI.Menus.Add(oModules, "LUI_M", "Test", BoMenuType.mt_STRING)
        SBOTools.UI.Menus.Enable(oModules, "LUI_M", False)
        Assert.False(App.Menus.Item("LUI_M").Enabled)
        SBOTools.UI.Menus.RemoveIfExists(oModules, "LUI_M")
        Assert.False(SBOTools.UI.Menus.Exists(oModules, "LUI_M"))
    End Sub

    ' S21: clsAutoManage saves a record from the form's data sources, loads it with its key locked,
    ' and browses the table through the menus, wrapping at both ends.
    <Fact>
    Public Sub AutoManageSavesLoadsAndBrowses()
        ' The Finally block deletes record 00000004, so every run saves that same next code.
        Dim oForm As FormTest = Ouvre("@LUI_CLI")
        Dim ds As UserDataSources = oForm.SBOForm.DataSources.UserDataSources
        Try
            ' Only Name and Ville are filled. Save must return 0 and write the next code, 00000004
            ' after the three seeded rows, back into the Code source.
            ds.Item("Name").ValueEx = "Delta" : ds.Item("Ville").ValueEx = "L"
            Assert.Equal(0, oForm.AutoManage.Save())
            Assert.Equal("00000004", ds.Item("Code").ValueEx)
            ' After menu 1282 the data sources are empty.
            App.ActivateMenuItem("1282")
            Assert.Equal("", ds.Item("Name").ValueEx)
            ' Load by key refills Name and Ville and disables tCode so the key cannot be edited.
            Assert.True(oForm.AutoManage.Load("00000004"))
            Assert.Equal({"Delta", "L"}, {ds.Item("Name").ValueEx, ds.Item("Ville").ValueEx})
            Assert.False(oForm.SBOForm.Items.Item("tCode").Enabled)
            ' Traced browsing: from 00000004, the last code, menu 1288 wraps to Alpha, the first.
            ' Menu 1289 from the first wraps to Delta, the last, and 1289 again steps back to
            ' Gamma.
            App.ActivateMenuItem("1288")
            Assert.Equal("Alpha", ds.Item("Name").ValueEx)
            App.ActivateMenuItem("1289")
            Assert.Equal("Delta", ds.Item("Name").ValueEx)
            App.ActivateMenuItem("1289")
            Assert.Equal("Gamma", ds.Item("Name").ValueEx)
        Finally
            oForm.Close()
            SBOTools.SQLExec("DELETE FROM ""@LUI_CLI"" WHERE ""Code"" = '00000004'")
        End Try
    End Sub

    ' S12: form items read and written.
    <Fact>
    Public Sub ItemsReadAndWritten()
        Dim oForm As FormTest = Ouvre()
        Dim sUID As String = oForm.FormUID
        ' The combo's valid values come from the Ville field's definition, so setting the bound
        ' source to L is shown by cVille as L.
        SBOTools.UI.ComboBox.LoadUDFValidValuesByXML(sUID, "cVille", "@LUI_CLI", "Ville")
        SBOTools.SetValDataSource(sUID, "Ville", "L")
        SBOTools.SetValDataSource(sUID, "Name", "Zeta")
        ' o1 and o2 both bind Opt, so selecting o2 (value B) makes o1 read B as well. The click on
        ' ck makes it read Y, and lib reads its caption.
        SBOTools.SetValOption(sUID, "o2", "B")
        oForm.SBOForm.Items.Item("ck").Click()
        Assert.Equal({"L", "Zeta", "Libellé", "Y", "B"}, {"cVille", "tName", "lib", "ck", "o1"}.Select(Function(i) SBOTools.GetValItem(sUID, i)))
        ' Mt is written as a number and must read back as 1234.5 after conversion through SBOVal.
        SBOTools.SetValDataSource(sUID, "Mt", 1234.5)
        Assert.Equal(1234.5, SBOTools.SBOVal(SBOTools.GetValDataSource(sUID, "Mt")))
        oForm.Close()
    End Sub

    ' S12: a grid filled over ADO, converted to a .NET DataTable and back, read by
    ' clsSBOFormsReader; a combo column, a combo and a WinForms list filled from queries.
    <Fact>
    Public Sub GridDataTablesAndCombos()
        Dim oForm As FormTest = Ouvre()
        Dim oGrid As Grid = Grille(oForm)
        Dim oDT As New SBOTools.UI.DataTable(oGrid.DataTable)
        ' The filter Code < 00000004 keeps exactly the three seeded rows, whatever other runs have
        ' added. Mt is a constant 2.5 on every row.
        oDT.ExecuteQuery("SELECT ""Code"", ""Name"", ""U_Ville"", 2.5 AS ""Mt"" FROM ""@LUI_CLI"" WHERE ""Code"" < '00000004' ORDER BY ""Code""", SBOTools.GetADOcnx())
        ' The grid's three rows are copied into a .NET DataTable, so row index 2 holds Mt 2.5.
        Dim oNet As System.Data.DataTable = SBOTools.GridToDataTable(oGrid)
        Assert.Equal({3, 2.5}, {oNet.Rows.Count, oNet.Rows(2)("Mt")})
        oNet.Rows(0)("Name") = "Alpha2"
        ' The changed name is written back into the grid's data table, and the reader sees Alpha2
        ' in row 0.
        oDT.CopyFrom(oNet)
        Dim oReader As New clsSBOFormsReader
        oReader.ReadDataTable(oGrid.DataTable)
        Assert.Equal({"Alpha2", 2.5}, {oReader(0, "Name"), oReader(1, "Mt")})
        ' The column becomes a combo before it is loaded. It must then hold the field's two valid
        ' values, P and L.
        oGrid.Columns.Item("U_Ville").Type = BoGridColumnType.gct_ComboBox
        SBOTools.UI.Grid.LoadUDFValidValuesByInLine(oGrid.Columns.Item("U_Ville"), "@LUI_CLI", "Ville")
        Assert.Equal(2, CType(oGrid.Columns.Item("U_Ville"), ComboBoxColumn).ValidValues.Count)
        ' Loaded from Code and Name ordered by code, so entry 1 is 00000002 with description Beta.
        SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.SBOForm.Items.Item("cVille").Specific, "SELECT ""Code"", ""Name"" FROM ""@LUI_CLI"" ORDER BY 1")
        Assert.Equal("Beta", CType(oForm.SBOForm.Items.Item("cVille").Specific, ComboBox).ValidValues.Item(1).Description)
        Dim oCLB As New System.Windows.Forms.CheckedListBox
        ' Only the table's user-defined fields are listed; of Code, Name and Ville, that is just
        ' Ville.
        SBOTools.CLBLoadZU(oCLB, "@LUI_CLI")
        Assert.Equal({"Ville"}, oCLB.Items.Cast(Of String))
        oForm.Close()
    End Sub

    ' S12: clicks select grid rows (Ctrl adds one); a group row selects its leaves.
    <Fact>
    Public Sub GridRowsSelection()
        Dim oForm As FormTest = Ouvre()
        Dim oGrid As Grid = Grille(oForm)
        ' Ordered by Ville then Code, the rows are L/00000002, P/00000001 and P/00000003. A click
        ' on row 1 then a Ctrl-click on row 2 leave two rows selected.
        oGrid.DataTable.ExecuteQuery("SELECT ""U_Ville"", ""Code"" FROM ""@LUI_CLI"" WHERE ""Code"" < '00000004' ORDER BY 1, 2")
        App.SendItemEvent(oForm.FormUID, "grid", BoEventTypes.et_CLICK, 1)
        App.SendItemEvent(oForm.FormUID, "grid", BoEventTypes.et_CLICK, 2, "", BoModifiersEnum.mt_CTRL)
        Assert.Equal(2, oGrid.Rows.SelectedRows.Count)
        ' Grouped on the first column, the rows become 0 group L, 1 leaf 00000002, 2 group P, 3
        ' leaf 00000001 and 4 leaf 00000003. Selecting group row 2 recursively selects 2, 3 and 4,
        ' and nothing before row 2 stays selected. Row 0 is a group at level 0 and row 1 a leaf at
        ' level 1.
        oGrid.CollapseLevel = 1
        SBOTools.SelectGridRow_Recurs(oGrid, 2, True)
        Assert.Equal({2, 3, 4}, {0, 1, 2}.Select(Function(i) oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder)))
        Assert.Equal({0, 1}, {SBOTools.UI.Grid.GetRowCollapseLevel(oGrid, 0), SBOTools.UI.Grid.GetRowCollapseLevel(oGrid, 1)})
        oForm.Close()
    End Sub

    ' S21: the selection list, single then multiple selection.
    <Fact>
    Public Sub SelectionListRaisesSelectCompleted()
        Dim oChoix As Collection = Nothing
        ' The handler is on the shared SelectCompleted event. It is removed in Finally so later
        ' selection windows do not feed this closure.
        Dim h As frmSelect.SelectCompletedEventHandler = Sub(p, c) oChoix = c
        AddHandler frmSelect.SelectCompleted, h
        Try
            Dim oSel As New frmSelect("169") With {.KeyColumn = "Code"}
            oSel.SQL_Select = "SELECT ""Code"", ""Name"" FROM ""@LUI_CLI"" ORDER BY ""Code"""
            ' Ordered by code, grid row 1 is 00000002. A double click returns it alone and hides
            ' the window.
            App.SendItemEvent(oSel.formUID, "ZeGrid", BoEventTypes.et_DOUBLE_CLICK, 1)
            Assert.Equal({"00000002"}, oChoix.Cast(Of String))
            Assert.False(oSel.visible)
            oSel = New frmSelect("169") With {.KeyColumn = "Code"}
            ' The True argument turns on multiple selection. Both pre-marked codes come back on
            ' bSelect, in no set order, so they are sorted before comparing.
            oSel.SQL_Select(True) = "SELECT ""Code"", ""Name"" FROM ""@LUI_CLI"""
            oSel.AddSelectedValue("00000001") : oSel.AddSelectedValue("00000003")
            App.Forms.Item(oSel.formUID).Items.Item("bSelect").Click()
            Assert.Equal({"00000001", "00000003"}, oChoix.Cast(Of String).OrderBy(Function(x) x))
        Finally
            RemoveHandler frmSelect.SelectCompleted, h
        End Try
    End Sub

    ' S21: the grid search window: a value found twice, "Contient", a combo column, a value absent.
    <Fact>
    Public Sub SearchWindowFindsGridRows()
        Dim oForm As FormTest = Ouvre()
        Dim oGrid As Grid = Grille(oForm)
        ' Rows 00000008 Beta and 00000009 Epsilon are added, so ordered by code the grid reads
        ' Alpha, Beta, Gamma, Beta, Epsilon. Finally removes them by deleting codes above
        ' 00000007.
        SBOTools.SQLExec("INSERT INTO ""@LUI_CLI"" VALUES ('00000008', 'Beta', 'P'), ('00000009', 'Epsilon', 'L')")
        Try
            oGrid.DataTable.ExecuteQuery("SELECT ""Code"", ""Name"", ""U_Ville"" FROM ""@LUI_CLI"" ORDER BY ""Code""")
            ' A hidden column is not offered: the column combo lists only Name and U_Ville.
            oGrid.Columns.Item("Code").Visible = False
            oGrid.Columns.Item("U_Ville").Type = BoGridColumnType.gct_ComboBox
            SBOTools.UI.Grid.LoadUDFValidValuesByInLine(oGrid.Columns.Item("U_Ville"), "@LUI_CLI", "Ville")
            LorriNo.frmSearch.NewSearch(oForm.FormUID, "grid", LorriNo.frmSearch.en_TypeGrid.Grid)
            Dim oSearch As Form = App.Forms.ActiveForm
            ' Saisit types into tVal (then validate) or selects in a combo (then combo select). It
            ' returns the first selected grid row, or -1 when none is selected.
            Dim Saisit = Function(pItem As String, pVal As String) As Integer
                             If pItem = "tVal" Then CType(oSearch.Items.Item(pItem).Specific, EditText).Value = pVal Else CType(oSearch.Items.Item(pItem).Specific, ComboBox).Select(pVal)
                             App.SendItemEvent(oSearch.UniqueID, pItem, If(pItem = "tVal", BoEventTypes.et_VALIDATE, BoEventTypes.et_COMBO_SELECT))
                             Return If(oGrid.Rows.SelectedRows.Count = 0, -1, oGrid.Rows.SelectedRows.Item(0))
                         End Function
            Assert.Equal({"Name", "U_Ville"}, CType(oSearch.Items.Item("cColUid").Specific, ComboBox).ValidValues.Cast(Of ValidValue).Select(Function(v) v.Value))
            Saisit("cColUid", "Name") : Saisit("cMethode", "Egale")
            ' Equality on Beta finds row 1, and repeating the search moves on to the next match,
            ' row 3.
            Assert.Equal({1, 3}, {Saisit("tVal", "Beta"), Saisit("tVal", "Beta")})
            Saisit("cMethode", "Like")
            ' In Like mode a partial value matches, so silo finds Epsilon in row 4.
            Assert.Equal(4, Saisit("tVal", "silo"))
            Saisit("cColUid", "U_Ville")
            ' A combo column swaps the text box for the cVal combo. Choosing L finds row 1, the
            ' first L row.
            Assert.Equal({False, True}, {oSearch.Items.Item("tVal").Visible, oSearch.Items.Item("cVal").Visible})
            Assert.Equal(1, Saisit("cVal", "L"))
            Saisit("cColUid", "Name")
            ' No row matches Omega, so the selection stays on row 1 and the status bar reports
            ' that nothing was found.
            Assert.Equal(1, Saisit("tVal", "Omega"))
            Assert.EndsWith("Aucun enregistrement trouvé.", App.StatusBar.LastText)
            oSearch.Close()
            ' A new search window on the same grid reopens with the last method and column, Like
            ' and Name.
            LorriNo.frmSearch.NewSearch(oForm.FormUID, "grid", LorriNo.frmSearch.en_TypeGrid.Grid)
            Assert.Equal({"Like", "Name"}, {"cMethode", "cColUid"}.Select(Function(i) CType(App.Forms.ActiveForm.Items.Item(i).Specific, ComboBox).Value))
            App.Forms.ActiveForm.Close()
        Finally
            oForm.Close()
            SBOTools.SQLExec("DELETE FROM ""@LUI_CLI"" WHERE ""Code"" > '00000007'")
        End Try
    End Sub

    ''' <summary>
    ''' Each argument reads item=quantity, at price 10, on a quotation for LUI1. The first line is
    ''' filled in place and Lines.Add comes before each later one. The document is returned unsaved.
    ''' </summary>
    Private Shared Function Devis(ParamArray pLignes() As String) As B1.Documents
        Dim oDoc As B1.Documents = Objet(B1.BoObjectTypes.oQuotations)
        oDoc.CardCode = "LUI1"
        For i As Integer = 0 To pLignes.Length - 1
            If i > 0 Then oDoc.Lines.Add()
            oDoc.Lines.ItemCode = pLignes(i).Split("="c)(0) : oDoc.Lines.Quantity = CDbl(pLignes(i).Split("="c)(1)) : oDoc.Lines.Price = 10
        Next
        Return oDoc
    End Function

    ''' <summary>
    ''' pDocEntry is placed unquoted in the SQL, so it must be a numeric key. Lines are returned in
    ''' LineNum order as item=quantity separated by spaces, or an empty string when there are none.
    ''' </summary>
    Private Shared Function Lignes(pDocEntry As String) As String
        Dim oRS As B1.Recordset = Objet(B1.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT ""ItemCode"", ""Quantity"" FROM ""QUT1"" WHERE ""DocEntry"" = " & pDocEntry & " ORDER BY ""LineNum""")
        Lignes = ""
        While Not oRS.EoF
            Lignes &= oRS.Fields.Item(0).Value & "=" & CDbl(oRS.Fields.Item(1).Value) & " "
            oRS.MoveNext()
        End While
        Return Lignes.Trim
    End Function

    ' S15: a document added through DI.Documents, then corrected against its source: the changed
    ' line takes the source's quantity, the line the source lacks is removed.
    <Fact>
    Public Sub DocumentAddedAndCorrectedFromSource()
        Assert.Equal(0, SBOTools.DI.Documents.Add(Devis("A1=2", "X9=1", "A2=1")))
        ' GetNewObjectKey, read right after the add, gives the DocEntry of the new quotation.
        Dim sEntry As String = SBOTools.SBOcomp.GetNewObjectKey
        Assert.Equal("A1=2 X9=1 A2=1", Lignes(sEntry))
        Dim oDest As B1.Documents = Objet(B1.BoObjectTypes.oQuotations)
        oDest.GetByKey(sEntry)
        ' Traced: the target has A1=2, X9=1, A2=1 and the source A1=5, A2=1. A1 takes 5, X9 is
        ' removed and A2 stays. The changes are written only by the Update that follows.
        Assert.True(SBOTools.DI.Documents.CorrigeDocFromSource(Devis("A1=5", "A2=1"), oDest))
        Assert.Equal(0, SBOTools.DI.Documents.Update(oDest))
        Assert.Equal("A1=5 A2=1", Lignes(sEntry))
    End Sub

    ' S15: a quotation duplicated, then moved to another customer.
    <Fact>
    Public Sub QuotationDuplicatedAndMoved()
        Assert.Equal(0, Devis("A1=2", "A2=3").Add())
        ' The copy gets its own DocEntry, with the same lines as the original.
        Dim sCopie As String = SBOTools.DuplicateClosedQuotations_ByDocEntry(SBOTools.SBOcomp.GetNewObjectKey)
        Assert.Equal("A1=2 A2=3", Lignes(sCopie))
        ' Moving to LUI2 yields another DocEntry, which holds the customer and the unchanged
        ' lines.
        Dim sAutre As String = SBOTools.QuotationSuperUpdate_ByDocEntry(sCopie, "LUI2", False, False)
        Assert.NotEqual(sCopie, sAutre)
        Assert.Equal("LUI2", SBOTools.GetSelect("SELECT ""CardCode"" FROM ""OQUT"" WHERE ""DocEntry"" = " & sAutre))
        Assert.Equal("A1=2 A2=3", Lignes(sAutre))
    End Sub

    ' S15: XMLHelper.clsDocument keeps values as the DI API takes them (date, enum, the ship-to
    ' city in both extensions), adds a document with lines, batch, expense and address, updates
    ' a line, cancels.
    <Fact>
    Public Sub ClsDocumentAddUpdateCancel()
        Dim oDoc As New XMLHelper.clsDocument(B1.BoObjectTypes.oQuotations)
        oDoc.SetProp("CardCode", "LUI1") : oDoc.SetProp("DocDate", "2024-03-05") : oDoc.SetProp("HandWritten", "N")
        oDoc.TaxExtension.SetProp("CityS", "Lyon")
        ' The dashed date reads back as eight digits, HandWritten N reads back as the enum name
        ' tNO, and CityS set on the tax extension reads back as ShipToCity on the address
        ' extension.
        Assert.Equal({"20240305", "tNO", "Lyon"}, {oDoc.GetProp("DocDate"), oDoc.GetProp("HandWritten", False), oDoc.AddressExtension.GetProp("ShipToCity")})
        oDoc.Lines.SetProp("ItemCode", "A1") : oDoc.Lines.SetProp("Quantity", "2")
        oDoc.Lines.BatchNumbers.BatchNumber = "LOT1" : oDoc.Lines.BatchNumbers.Quantity = "2"
        oDoc.Lines.Add()
        oDoc.Lines.SetProp("ItemCode", "A2") : oDoc.Lines.SetProp("Quantity", "1")
        ' a deleted line leaves the line before it current
        oDoc.Lines.Add() : oDoc.Lines.SetProp("ItemCode", "A3") : oDoc.Lines.Delete()
        Assert.Equal("A2", oDoc.Lines.GetProp("ItemCode"))
        oDoc.Expenses.ExpenseCode = 1 : oDoc.Expenses.LineTotal = 12.5
        Assert.Equal(0, oDoc.Add())
        Dim sEntry As String = SBOTools.SBOcomp.GetNewObjectKey
        Assert.Equal("A1=2 A2=1", Lignes(sEntry))
        ' Each query is suffixed with the DocEntry filter. LineTotal is cast to FLOAT so the
        ' expense total reads back as 12.5.
        Assert.Equal({"LOT1", "12.5", "Lyon"}, {"SELECT ""BatchNum"" FROM ""IQUT1""", "SELECT CAST(""LineTotal"" AS FLOAT) FROM ""QUT3""", "SELECT ""CityS"" FROM ""QUT12"""}.Select(Function(q) SBOTools.GetSelect(q & " WHERE ""DocEntry"" = " & sEntry)))
        Dim oMaj As New XMLHelper.clsDocument(B1.BoObjectTypes.oQuotations)
        Assert.True(oMaj.GetByKey(CInt(sEntry)))
        oMaj.Lines.SetCurrentLineByNum(1)
        oMaj.Lines.SetProp("Quantity", "4")
        Assert.Equal(0, oMaj.Update())
        Assert.Equal("A1=2 A2=4", Lignes(sEntry))
        ' Cancelling sets CANCELED to Y on the same document.
        Assert.Equal(0, oMaj.Cancel())
        Assert.Equal("Y", SBOTools.GetSelect("SELECT ""CANCELED"" FROM ""OQUT"" WHERE ""DocEntry"" = " & sEntry))
    End Sub

End Class
