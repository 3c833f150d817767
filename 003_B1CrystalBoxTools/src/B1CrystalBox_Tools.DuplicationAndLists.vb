' Duplicates tasks in the database together with their planifications, report files and exports,
' fills combo boxes and sequence grids, and reads parameter and recipient grids into collection
' objects. Each UI method switches on enFormManager and casts the untyped control to the matching
' SAP UI or Windows Forms type, so the caller must pass a control of the kind the enum value
' names. Duplication works from the top down: DuplicationTask saves a renamed copy and reads back
' its key. It then copies each planification and each file under that key, and DuplicationFileRPT
' copies the file's exports under the new file code. Errors are either rethrown with the method
' name as a prefix or shown in a message box.
Imports System.Windows.Forms
Imports IXVINOR_CrystalTools
Imports IXVINOR_ClassLib
Imports System.Data.SqlClient

Partial Public Class B1CrystalBox_Tools


    ''' <summary>
    ''' Duplication d'une tache et ses agrégats (planifications, fichiers et exports)
    ''' </summary>
    ''' <param name="pTask"></param>
    ''' <param name="cnADO"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function DuplicationTask(ByRef pTask As clsTask, ByRef cnADO As ADODB.Connection) As Integer
        ' Key of the saved copy; every duplicated planification and file is attached to it, and it
        ' is the function's result.
        Dim iKeyNewTask As Integer
        Dim recSet As New ADODB.Recordset
        ' Only the name and timeout are carried onto the new task before its first Save; the child
        ' records are copied afterwards, once the new key is known.
        Try
            ' chargement de la tache en memoire
            pTask.Load()
            ' duplique dans la base la tache
            Dim newTask As New clsTask("", cnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
            ' Keeps at most 94 characters of the source name before appending " (bis)", so the
            ' result never exceeds 100 characters. A 120-character name becomes its first 94
            ' characters plus the suffix, and a 20-character name is kept whole, giving 26
            ' characters.
            newTask.Name = pTask.Name.Substring(0, IIf(pTask.Name.Length > 94, 94, pTask.Name.Length)) & " (bis)"
            newTask.TimeOut = pTask.TimeOut
            newTask.Save()
            ' Get clé de la nouvelle tache
            Dim sSQL As String = "SELECT MAX(""Code"") AS ""MaxCode"" FROM ""Tasks"""
            ' The new task's key is read back as the highest Code in Tasks right after Save, which
            ' relies on the saved copy holding the largest code at that moment.
            recSet.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            iKeyNewTask = recSet.Fields("MaxCode").Value
            recSet.Close()

            ' recherche si existe des planifications
            sSQL = "SELECT p.""Code"" FROM ""Planifications"" p INNER JOIN ""Tasks"" t ON t.""Code"" = p.""TaskCode"" AND t.""Code"" = " & pTask.Code
            ' Planifications are selected by the source task's code, and each one is saved again
            ' with iKeyNewTask as its task.
            recSet.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Dim oPlanif As clsPlanif = Nothing
            While Not recSet.EOF()
                ' Each planification is built from its own code; DuplicationPlanification calls
                ' Load once more before copying the fields.
                oPlanif = New clsPlanif(recSet.Fields("Code").Value.ToString, cnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
                ' chargement de la planification
                oPlanif.Load()
                ' duplication de la planification
                DuplicationPlanification(oPlanif, cnADO, iKeyNewTask)
                recSet.MoveNext()
            End While
            ' The recordset object is reused for the next query, and ADO requires it to be closed
            ' before Open is called again.
            recSet.Close()

            ' recherche si existe des fichiers + export
            sSQL = "SELECT f.""Code"" FROM ""CRFiles"" f INNER JOIN ""Tasks"" t ON t.""Code"" = f.""TaskCode"" AND t.""Code"" = " & pTask.Code
            ' Files are passed on with iKeyNewTask as their task code, so DuplicationFileRPT keeps
            ' each path unchanged and also copies that file's exports.
            recSet.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Dim oFileRPT As clsFileRPT = Nothing
            While Not recSet.EOF()
                oFileRPT = New clsFileRPT(recSet.Fields("Code").Value.ToString, cnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
                ' chargement du fichier
                oFileRPT.Load()
                ' duplication du fichier
                DuplicationFileRPT(oFileRPT, cnADO, iKeyNewTask)
                recSet.MoveNext()
            End While
            recSet.Close()
            Return iKeyNewTask

        Catch ex As Exception
            ' The rethrown exception carries the function name and the inner message as text only.
            Throw New Exception("DuplicationTask : " & ex.Message)
        End Try
    End Function

	''' <summary>
	''' Fills the unit list for the first value with hours and minutes. On the SAP UI the list is
	''' cleared and starts with a blank entry keyed "-1"; the Windows list has no blank entry. Any
	''' other form manager value raises an error, which is rethrown with the method prefix.
	''' </summary>
	Public Overloads Shared Sub cbUnitValue1_DropDown(ByRef pCb As Object, ByVal pFormManager As enFormManager)
		Try
			Select Case (pFormManager)
				Case enFormManager.SAP
					Dim Comb As SAPbouiCOM.ComboBox = pCb
					LorriNo.SBOTools.ClearComboBox(Comb)
					Comb.ValidValues.Add("-1", "")
					Comb.ValidValues.Add("Heures", "Heures")
					Comb.ValidValues.Add("Minutes", "Minutes")
				Case enFormManager.Win
					Dim Comb As ComboBox = pCb
					Comb.Items.Clear()
					Comb.Items.Add("Heures")
					Comb.Items.Add("Minutes")
				Case Else
					Throw New Exception("Le type de système de l'application n'est pas défini !")
			End Select
		Catch ex As Exception
			Throw New Exception("InitUnitValue1 (" & pFormManager.ToString & ") : " & ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Fills the recurrence list. SAP entries are keyed "0" to "3" after the blank "-1", and the
    ''' Windows items are added in the same order with no blank. A Windows SelectedIndex therefore
    ''' equals the SAP key: index 3 and key "3" both mean "Chaque mois". Errors here are shown in a
    ''' message box instead of being rethrown.
    ''' </summary>
    Public Overloads Shared Sub cbEachMode_DropDown(ByVal pCb As Object, ByVal pFormManager As enFormManager)
		Try
			Select Case (pFormManager)
                Case enFormManager.SAP
                    Dim Comb As SAPbouiCOM.ComboBox = pCb
                    LorriNo.SBOTools.ClearComboBox(Comb)
                    Comb.ValidValues.Add("-1", "")
                    Comb.ValidValues.Add("0", "Une fois")
                    Comb.ValidValues.Add("1", "Chaque jour")
                    Comb.ValidValues.Add("2", "Chaque semaine")
                    Comb.ValidValues.Add("3", "Chaque mois")
                Case enFormManager.Win
                    Dim Comb As ComboBox = pCb
                    Comb.Items.Clear()
                    Comb.Items.Add("Une fois")
                    Comb.Items.Add("Chaque jour")
                    Comb.Items.Add("Chaque semaine")
                    Comb.Items.Add("Chaque mois")
				Case Else
					Throw New Exception("Le type de système de l'application n'est pas défini !")
			End Select
		Catch ex As Exception
			MsgBox("InitEachMode (" & pFormManager.ToString & ") : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
		End Try
	End Sub

    ''' <summary>
    ''' Rebuilds the second-value list from the recurrence choice in pCb2. Only the monthly choice
    ''' (SAP key "3" or Windows index 3) yields the days 1 to 31. Any other choice leaves the SAP
    ''' list with just its blank entry and the Windows list empty.
    ''' </summary>
    Public Overloads Shared Sub cbValue2_DropDown(ByVal pCb1 As Object, ByVal pCb2 As Object, ByVal pFormManager As enFormManager)
		Try
            Select Case (pFormManager)
                Case enFormManager.SAP
                    Dim Comb1 As SAPbouiCOM.ComboBox = pCb1
                    Dim Comb2 As SAPbouiCOM.ComboBox = pCb2
                    LorriNo.SBOTools.ClearComboBox(Comb1)
                    Comb1.ValidValues.Add("-1", "")
                    ' When no recurrence is selected on the SAP UI, nothing is read and the list
                    ' keeps only the blank entry.
                    If Comb2.Selected IsNot Nothing Then
                        Select Case (Comb2.Selected.Value)
                            Case "3"
                                For i = 1 To 31
                                    Comb1.ValidValues.Add(i.ToString, i.ToString)
                                Next
                        End Select
                    End If
                Case enFormManager.Win
                    Dim Comb1 As ComboBox = pCb1
                    Dim Comb2 As ComboBox = pCb2
                    Comb1.Items.Clear()
                    ' Relies on the item order set by cbEachMode_DropDown, where index 3 is the
                    ' monthly entry; a SelectedIndex of -1, meaning nothing is selected, matches
                    ' no case.
                    Select Case (Comb2.SelectedIndex)
                        Case 3
                            For i = 1 To 31
                                Comb1.Items.Add(i.ToString)
                            Next
                    End Select
                Case Else
                    Throw New Exception("Le type de système de l'application n'est pas défini !")
            End Select
		Catch ex As Exception
			MsgBox("InitEachMode (" & pFormManager.ToString & ") : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
		End Try
	End Sub

    ''' <summary>
    ''' Shows the sequences of a planification in the grid pItem, one row per sequence holding a
    ''' file, an export and a delay, and ticks pCb when at least one sequence exists. The Windows
    ''' branch fills the grid row by row from the join query. The SAP branch counts first, hides the
    ''' grid when the count is zero, and otherwise loads the grid from a text-cast variant of the
    ''' query. Errors are shown in a message box, not rethrown.
    ''' </summary>
    Public Overloads Shared Sub LoadSeq(ByVal pPlanifCode As String, _
    ByRef pCb As Object, ByRef pItem As Object, ByRef cnADO As ADODB.Connection, ByVal pFormManager As enFormManager)
        Dim recSet As New ADODB.Recordset
        ' pPlanifCode is inserted directly into the SQL text, so it must hold a numeric code.
        Dim sSQL As String = "SELECT s.*, f.""TaskCode"", e.""CRFileCode"", e.""Name"" AS ""NameExport"", f.""Name"" AS ""NameFile"" FROM ""Sequences"" s INNER JOIN ""CRExports"" e ON e.""Code"" = s.""CRExportCode"" AND " & _
                             "s.""PlanifCode"" = " & pPlanifCode & " INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode"""
        Try
            Select Case pFormManager
                Case enFormManager.Win
                    Dim _Grd As DataGridView = pItem
                    Dim _Chk As CheckBox = pCb

                    _Grd.Rows.Clear()
                    recSet.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    ' The first sequence row supplies the task code passed to LoadFichiersPlanif,
                    ' before any sequence row is added.
                    If Not recSet.EOF Then
                        _Chk.Checked = True
                        LoadFichiersPlanif(recSet.Fields("TaskCode").Value.ToString, _Grd, cnADO, enFormManager.Win)

                        While Not recSet.EOF()
                            ' Row layout: the file code, an empty export cell that is filled
                            ' below, then the delay.
                            Dim rowDef() As Object = {recSet.Fields("CRFileCode").Value, "", recSet.Fields("Delays").Value}
                            _Grd.Rows.Add(rowDef)
                            ' The row just added is addressed as Count - 2, which counts on the
                            ' grid keeping a trailing new-row entry; after the first Add, Count is
                            ' 2 and the filled row is index 0. That row's export list is loaded
                            ' first, so the export code set on the next line matches an item of
                            ' the combo cell.
                            InitExportGridSeq(pItem, _Grd.Rows.Count - 2, 0, cnADO, enFormManager.Win)
                            _Grd.Rows(_Grd.Rows.Count - 2).Cells(1).Value = recSet.Fields("CRExportCode").Value
                            recSet.MoveNext()
                        End While
                    Else
                        _Chk.Checked = False
                        _Grd.Rows.Clear()
                    End If
                    recSet.Close()
                    recSet = Nothing

                Case enFormManager.SAP
                    Dim _Item As SAPbouiCOM.Item = pItem
                    Dim _Grd As SAPbouiCOM.Grid = _Item.Specific
                    Dim _Chk As SAPbouiCOM.CheckBox = pCb
                    Dim _dtGrd As SAPbouiCOM.DataTable

                    ' The count decides visibility: with 0 sequences the checkbox is cleared and
                    ' the grid is hidden, and this recordset is closed after the If.
                    recSet.Open("SELECT COUNT(""Code"") AS ""Nb"" FROM ""Sequences"" WHERE ""PlanifCode"" = " & pPlanifCode, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    If recSet.Fields("Nb").Value = 0 Then
                        _Chk.Checked = False
                        _Item.Visible = False
                    Else
                        ' The count recordset must be closed before the same object opens the full
                        ' query.
                        recSet.Close()
                        ' Attribution de la valeur dans la liste déroulante
                        recSet.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                        ' Only the first row is read, to get the task code passed to
                        ' LoadFichiersPlanif once the grid is filled.
                        Dim sCodeFichier As String = recSet.Fields("TaskCode").Value.ToString
                        _Chk.Checked = True
                        _Item.Visible = True
                        ' File, export and delay columns are cast to NVARCHAR(20) so the grid
                        ' receives them as text, and the Export column is declared alphanumeric
                        ' before the query runs.
                        sSQL = "SELECT CAST(e.""CRFileCode"" AS NVARCHAR(20)) AS ""Fichier"", CAST(s.""CRExportCode"" AS NVARCHAR(20)) AS ""Export"", e.""Name"", CAST(s.""Delays"" AS NVARCHAR(20)) AS ""Delais"" FROM ""Sequences"" s INNER JOIN ""CRExports"" e ON e.""Code"" = s.""CRExportCode"" AND " & _
                                 "s.""PlanifCode"" = " & pPlanifCode & " INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode"""
                        _dtGrd = _Grd.DataTable
                        Dim sbodtGrd As New LorriNo.SBOTools.UI.DataTable(_dtGrd)
                        _Grd.DataTable = _dtGrd
                        sbodtGrd.SpecificColFormat.Add("Export", SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
                        ' This grid query runs through AdocnParams rather than cnADO.
                        sbodtGrd.ExecuteQuery(sSQL, AdocnParams)
                        LoadFichiersPlanif(sCodeFichier, _Grd, cnADO, enFormManager.SAP)
                    End If
                    recSet.Close()
            End Select
        Catch ex As Exception
            MsgBox("LoadSeq (" & pFormManager.ToString & ") : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the export choices for one Windows grid row. When the row index is 0 or more and the
    ''' column is 0, the combo cell in column 1 is bound to the exports of the file in column 0,
    ''' showing Name and storing Code. Other columns, negative rows and the SAP form manager leave
    ''' the grid untouched. An empty file cell makes ToString fail, and that error is rethrown with
    ''' the method prefix.
    ''' </summary>
    Public Overloads Shared Sub InitExportGridSeq(ByRef pGrid As Object, ByVal iRow As Integer, ByVal iCol As Integer, ByRef cnADO As ADODB.Connection, ByVal pFormManager As enFormManager)
        Try
            Select Case pFormManager
                Case enFormManager.Win
                    Dim _Grd As DataGridView = pGrid
                    ' grille Fichiers / export
                    If iRow >= 0 And iCol = 0 Then
                        'Si sélection d'un fichier, chargement de la liste des exports
                        Dim clColExportCode As DataGridViewComboBoxCell = _Grd.Rows(iRow).Cells(1)
                        Dim dtb As New DataTable, sSQL As String
                        sSQL = "SELECT ""Code"", ""Name"" FROM ""CRExports"" WHERE ""CRFileCode"" = " & _Grd.Rows(iRow).Cells(0).Value.ToString
                        dtb = ADOTools.QueryToDataTable(sSQL, cnADO, "")
                        clColExportCode.DataSource = dtb
                        clColExportCode.DisplayMember = "Name"
                        clColExportCode.ValueMember = "Code"
                    End If
            End Select
        Catch ex As Exception
            Throw New Exception("initExportGridSeq : " & ex.Message)
        End Try
    End Sub

#Region "Duplication classes"
    ''' <summary>
    ''' Duplication d'une classe de type clsPlanif
    ''' </summary>
    ''' <param name="pPlanification">clsPlanification</param>    
    ''' <param name="cnADO">Réference vers une connexion ADO</param>
    ''' <returns>Code de duplication dans la base</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function DuplicationPlanification(ByRef pPlanification As clsPlanif, ByRef cnADO As ADODB.Connection, _
                                                              Optional ByVal pTaskCode As String = "") As Integer
        Dim oRecordset As New ADODB.Recordset
        Try
            ' Reloads the source even if the caller already did, so its fields are current before
            ' they are copied.
            pPlanification.Load()
            Dim oPlanif As clsPlanif = New clsPlanif("", cnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
            ' With the default empty pTaskCode the copy stays on the source task; DuplicationTask
            ' passes the new task key, so the copy moves to the duplicated task.
            oPlanif.TaskCode = IIf(pTaskCode = "", pPlanification.TaskCode, pTaskCode)
            oPlanif.ExecMode = pPlanification.ExecMode
            oPlanif.Value1 = pPlanification.Value1
            oPlanif.UnitValue1 = pPlanification.UnitValue1
            oPlanif.EachMode = pPlanification.EachMode
            oPlanif.Value2 = pPlanification.Value2
            oPlanif.Monday = pPlanification.Monday
            oPlanif.Tuesday = pPlanification.Tuesday
            oPlanif.Wednesday = pPlanification.Wednesday
            oPlanif.Thursday = pPlanification.Thursday
            oPlanif.Friday = pPlanification.Friday
            oPlanif.Saturday = pPlanification.Saturday
            oPlanif.Sunday = pPlanification.Sunday
            oPlanif.Hour2 = pPlanification.Hour2
            ' LastExecution is copied as well, so the copy starts with the source's last-run
            ' value.
            oPlanif.LastExecution = pPlanification.LastExecution
            ' The value returned by Save is handed back as the new planification code.
            Return oPlanif.Save()

        Catch ex As Exception
            Throw New Exception("DuplicationPlanification : " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Duplication d'une classe de type clsFileRPT
    ''' </summary>
    ''' <param name="pFileRPT">clsFileRPT</param>
    ''' <param name="pCnADO">Réference vers une connexion ADO</param>
    ''' <returns>Code de duplication dans la base</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function DuplicationFileRPT(ByRef pFileRPT As clsFileRPT, ByRef pCnADO As ADODB.Connection, Optional ByVal pTaskCode As String = "") As Integer
        Dim iCodeFileRPT As Integer, recSet As New ADODB.Recordset
        Try
            ' Reloads the source before its task code and path are read.
            pFileRPT.Load()
            Dim oFilé As New clsFileRPT("", pCnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
            Dim sSql As String

            oFilé.TaskCode = IIf(pTaskCode = "", pFileRPT.TaskCode, pTaskCode)
            ' " (bis)" is appended only for a standalone copy on the same task, so a path P is
            ' saved as "P (bis)". When a task code is given, as from DuplicationTask, the path is
            ' kept unchanged.
            oFilé.Path = pFileRPT.Path + IIf(pTaskCode = "", " (bis)", "")
            ' The new file code from Save is needed before the exports are copied, because each
            ' copied export is attached to it.
            iCodeFileRPT = oFilé.Save()
            ' --------------------------------------------------------
            ' duplication des exports
            sSql = "SELECT e.""Code"" FROM ""CRExports"" e INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode"" AND f.""Code"" = " & pFileRPT.Code
            ' Exports are selected by the source file's code, and DuplicationExport duplicates
            ' each one with iCodeFileRPT as its file.
            recSet.Open(sSql, pCnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Dim oExport As clsExport = Nothing
            While Not recSet.EOF
                oExport = New clsExport(recSet.Fields("Code").Value.ToString, pCnADO, IXVINOR_ClassLib.Objets.enExecMode.Normal)
                oExport.Load()
                DuplicationExport(oExport, pCnADO, iCodeFileRPT)
                recSet.MoveNext()
            End While
            recSet.Close()
            Return iCodeFileRPT
        Catch ex As Exception
            Throw New Exception("DuplicationFileRPT : " & ex.Message)
        End Try
    End Function

#End Region

#Region "Nouvelle fenêtre modification des connexions"
    ''' <summary>
    ''' Fills the connection type list with keys "1" and "2" on the SAP UI only; the Windows form
    ''' manager falls through without change.
    ''' </summary>
    Public Overloads Shared Sub cbCnxType_DropDown(ByRef pCb As Object, ByVal pFormManager As enFormManager)
        Try
            Select Case pFormManager
                Case enFormManager.SAP
                    Dim sbCnxType As SAPbouiCOM.ComboBox = pCb
                    LorriNo.SBOTools.UI.ComboBox.Clear(sbCnxType)
                    sbCnxType.ValidValues.Add("1", "Principale")
                    sbCnxType.ValidValues.Add("2", "De lecture déportée")
                    ' The version is compared as text against the threshold string, and only at or
                    ' above it is the combo set to show value and description.
                    If LorriNo.SBOTools.SBOcomp.Version >= "882079" Then
                        sbCnxType.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                    End If
            End Select
        Catch ex As Exception
            Throw New Exception("InitCnxType (" & pFormManager.ToString & ") : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Gestion fenêtre nouvelle mise en forme des paramètres d'exports"
	''' <summary>
	''' Initialisation de la combobox imprimante en fonction des imprimantes installées
	''' </summary>
	''' <param name="pCb"></param>
	''' <param name="pFormManager"></param>
	''' <remarks></remarks>
    Public Overloads Shared Sub cbPrinter_DropDown(ByRef pCb As Object, ByVal pFormManager As enFormManager)
        ' Both branches put a blank entry first, followed by the names returned by
        ' Printers.GetPrintersList, so the first position in the list is the empty choice.
        Try
            Select Case pFormManager
                Case enFormManager.Win
                    Dim _CbWin As ComboBox = pCb
                    _CbWin.Items.Clear()
                    ' Ajout d'un valeur blanc pour ajout d'une masse imprimante
                    _CbWin.Items.Add("")
                    For Each s As String In Printers.GetPrintersList
                        _CbWin.Items.Add(s)
                    Next
                Case enFormManager.SAP
                    Dim _CbSBO As SAPbouiCOM.ComboBox = pCb
                    LorriNo.SBOTools.UI.ComboBox.Clear(_CbSBO)
                    ' Ajout d'un valeur blanc pour ajout d'une masse imprimante
                    _CbSBO.ValidValues.Add("", "")
                    For Each s As String In Printers.GetPrintersList
                        _CbSBO.ValidValues.Add(s, s)
                    Next
            End Select
        Catch ex As Exception
            Throw New Exception("InitPrinter (" & pFormManager.ToString & ") : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Construction des jeux de paramètre et destinataires des exports à partir des grilles"
	''' <summary>
	''' Récupération des paramètres des exports à partir d'une grille de saisie et loading dans une classe de params
	''' </summary>
	''' <param name="pGrid">Grille contenant les paramètres des exports</param>
	''' <param name="pClsParams">Classe de paramètre à alimenter</param>
	''' <param name="pFormManager">Type de formulaire (SAP ou windows)</param>
	''' <remarks></remarks>
    Public Overloads Shared Sub ParamsRPTToClsParams(ByRef pGrid As Object, ByRef pClsParams As clsParamsRPT, _
    ByVal pFormManager As B1CrystalBox_Tools.enFormManager)
		' Copies every grid row into pClsParams, passing column 0 as the first argument and column
		' 1 as the second; rows are added in grid order with no filtering.
		Try
			Select Case pFormManager
				Case B1CrystalBox_Tools.enFormManager.Win
                    Dim grdParams As DataGridView = pGrid
                    For Each dr As DataGridViewRow In grdParams.Rows
                        pClsParams.Add(dr.Cells(0).Value, dr.Cells(1).Value)
                    Next
                Case enFormManager.SAP
                    Dim _dtGrd As SAPbouiCOM.DataTable = CType(pGrid, SAPbouiCOM.Grid).DataTable
                    ' SAP rows are read from the grid's DataTable by column index, 0 and 1, from
                    ' the first row to the last.
                    For idr As Integer = 0 To _dtGrd.Rows.Count - 1
                        pClsParams.Add(_dtGrd.GetValue(0, idr), _dtGrd.GetValue(1, idr))
                    Next
                    _dtGrd = Nothing
			End Select
		Catch ex As Exception
            Throw New Exception("ParamsRPTToClsParams (" & pFormManager.ToString & ") : " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Récupération des paramètres recipiens des exports à partir d'une grille de saisie SAP ou Windows et loading dans une classe de destinataires
	''' </summary>
	''' <param name="pGrid">Grille contenant les recipiens</param>
	''' <param name="pClsReceivers">Classe de recipiens à alimenter</param>
	''' <param name="pFormManager">Type de formulaire (SAP ou windows)</param>
	''' <remarks></remarks>
    Public Overloads Shared Sub UsersSAPToClsReceivers(ByRef pGrid As Object, ByRef pClsReceivers As clsReceivers, ByVal pFormManager As B1CrystalBox_Tools.enFormManager)
		' Adds a receiver for each user row that has at least one of the four flags in columns 2
		' to 5 set, passing the user from column 0; rows with no flag set are skipped.
		Try
			Select Case pFormManager
				Case B1CrystalBox_Tools.enFormManager.Win
                    Dim grdUsers As DataGridView = pGrid
                    For Each dr As DataGridViewRow In grdUsers.Rows
                        If dr.Cells(2).Value Or dr.Cells(3).Value Or dr.Cells(4).Value Or dr.Cells(5).Value Then
							pClsReceivers.Add(dr.Cells(0).Value, dr.Cells(2).Value, dr.Cells(3).Value, dr.Cells(4).Value, dr.Cells(5).Value)
						End If
                    Next
                Case enFormManager.SAP
                    Dim _dtGrdUsers As SAPbouiCOM.DataTable = CType(pGrid, SAPbouiCOM.Grid).DataTable
                    Dim valToIn As Boolean = False, valCC As Boolean = False, valCCI As Boolean = False, valFTP As Boolean = False
                    For idr As Integer = 0 To _dtGrdUsers.Rows.Count - 1
                        ' SAP checkbox cells hold "Y" or another text, so each is turned into a
                        ' Boolean first. For example, flags Y, N, N, N add the user with only
                        ' valToIn true.
                        valToIn = IIf(_dtGrdUsers.GetValue(2, idr) = "Y", True, False)
                        valCC = IIf(_dtGrdUsers.GetValue(3, idr) = "Y", True, False)
                        valCCI = IIf(_dtGrdUsers.GetValue(4, idr) = "Y", True, False)
                        valFTP = IIf(_dtGrdUsers.GetValue(5, idr) = "Y", True, False)
                        If valToIn Or valCC Or valCCI Or valFTP Then
                            pClsReceivers.Add(_dtGrdUsers.GetValue(0, idr), valToIn, valCC, valCCI, valFTP)
                        End If
                    Next
                    _dtGrdUsers = Nothing
			End Select
		Catch ex As Exception
            Throw New Exception("UsersSAPToClsReceivers (" & pFormManager.ToString & ") : " & ex.Message)
		End Try

	End Sub
#End Region

End Class
