' Builds the task tree from one four-part UNION query: tasks at the root, schedules and report
' files under each task, and exports under each file. Selecting a node calls refreshTree,
' reselects the same node by its key path, and shows the group box and New buttons for that level.
' The shared flag isAfter stops the selection events raised while the tree is cleared or
' reselected from re-running that logic. loadExport cancels selection changes while an export
' loads, and jetonEnCours is set while any item loads. The remaining handlers switch the schedule
' entry controls between interval and dated modes, and the dgvSeq handlers map combo cells between
' Code and Name.
Imports ADODB
Imports System.Threading.Thread
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.Objets.clsSAPConnect
Imports B1_CrystalBox_Tools
Imports System.Windows.Forms

Partial Public Class frmPlanif
    Inherits System.Windows.Forms.Form

#Region "Tree"
    ''' <summary>
    ''' Chargement de l'arborescence
    ''' </summary>
    Private Sub refreshTree()

        ' rs reads the flat tree rows. rs2 is opened and closed once per 'P' row to fetch that
        ' schedule's full record, so it must be closed before the next row reopens it.
        Dim rs As New Recordset
        rs.CursorLocation = CursorLocationEnum.adUseClient
        Dim rs2 As New Recordset
        rs2.CursorLocation = CursorLocationEnum.adUseClient

        ' The sorter is installed only on the first call and then orders sibling nodes for every
        ' later rebuild.
        If IsNothing(tvTache.TreeViewNodeSorter) Then
            tvTache.TreeViewNodeSorter = New MyTreeViewNodeSorter
        End If

        ' The wait control replaces the tree while it loads, and DoEvents lets that swap paint
        ' before the query blocks the UI thread.
        tvTacheWait.Visible = True
        tvTacheWait.Dock = DockStyle.Top

        tvTache.Visible = False
        tvTache.Dock = DockStyle.None

        Application.DoEvents()

        ' Mono selects another node each time the selected one is removed, raising BeforeSelect and
        ' AfterSelect; .NET raises neither while the nodes are cleared.
        Dim bIsAfter As Boolean = isAfter
        ' isAfter is forced to True during Clear so any selection events raised meanwhile are
        ' ignored by both selection handlers. The previous value is restored rather than reset to
        ' False, because AfterSelect calls this method while isAfter is already True.
        isAfter = True
        tvTache.Nodes.Clear()
        isAfter = bIsAfter

        Try
            ' Each row carries a one-letter Type (T, P, F, E), and unused columns are NULL so the
            ' four SELECTs line up. The loop finds parent nodes by key, so it relies on each task
            ' row arriving before its P and F rows, and each F row before its E rows.
            rs.Open("SELECT 'T' AS ""Type"" , ""Code"" AS ""CodeTache"" , ""Name"" AS ""Tache"" , " & _
                                 "NULL AS ""Planif"" , NULL AS ""CRFileCode"" , NULL AS ""CRFile"" , NULL AS ""CRExportCode"" , NULL AS ""CRExport"" " & _
                                 "FROM ""Tasks"" t " & _
                                 "UNION ALL " & _
                                 "SELECT 'P' AS ""Type"" , t.""Code"" , t.""Name"" , CAST(p.""Code"" AS VARCHAR(10)) , NULL , NULL , NULL , NULL " & _
                                 "FROM ""Tasks"" t " & _
                                 "INNER JOIN ""Planifications"" p ON p.""TaskCode"" = t.""Code"" " & _
                                 "UNION ALL " & _
                                 "SELECT 'F' AS ""Type"" , t.""Code"" , t.""Name"" , NULL , f.""Code"" , f.""Name"" , NULL , NULL " & _
                                 "FROM ""Tasks"" t " & _
                                 "INNER JOIN ""CRFiles"" f ON f.""TaskCode""= t.""Code"" " & _
                                 "UNION ALL " & _
                                 "SELECT 'E' AS ""Type"" , t.""Code"" , t.""Name"" , NULL , f.""Code"" , f.""Name"" , e.""Code"" , e.""Name"" " & _
                                 "FROM ""Tasks"" t " & _
                                 "INNER JOIN ""CRFiles"" f ON f.""TaskCode"" = t.""Code"" " & _
                                 "INNER JOIN ""CRExports"" e ON e.""CRFileCode"" = f.""Code""", _
                                 B1CrystalBox_Tools.AdocnParams, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

            While Not rs.EOF

                ' Node keys are the type letter plus the code: task 12 gives "T12" and file 5
                ' gives "F5". AfterSelect and getLastExportNode use these keys to find nodes
                ' again. Image indexes 0 to 3 mark task, schedule, file and export; AfterSelect
                ' uses ImageIndex 1 to tell a schedule from a file at level 1.
                Select Case rs.Fields("Type").Value
                    Case "T"
                        tvTache.Nodes.Add("T" & rs.Fields("CodeTache").Value.ToString, rs.Fields("Tache").Value, 0, 0)
                    Case "P"
                        ' The schedule code is concatenated unquoted, and the task code passes
                        ' through StrClean before being joined to the SQL.
                        Dim tn As TreeNode = tvTache.Nodes("T" & rs.Fields("CodeTache").Value.ToString)
                        rs2.Open("SELECT p.* " & _
                                      "FROM ""Planifications"" p " & _
                                      "INNER JOIN ""Tasks"" t ON t.""Code"" = p.""TaskCode"" AND p.""Code"" = " & _
                                      rs.Fields("Planif").Value.ToString & " AND t.""Code"" = " & StrClean(rs.Fields("CodeTache").Value.ToString, False), _
                                      B1CrystalBox_Tools.AdocnParams)
                        ' ExecMode "1" is an interval: Value1 15 with UnitValue1 "minutes" gives
                        ' "Toutes les 15 minutes". ExecMode "2" is dated and worded by EachMode.
                        ' Any other ExecMode leaves the caption empty, but the node is still
                        ' added.
                        Dim sCaption As String = ""
                        If Not rs2.EOF Then
                            Select Case rs2.Fields("ExecMode").Value
                                Case "1"
                                    sCaption = sCaption & "Toutes les " & rs2.Fields("Value1").Value.ToString & " " & rs2.Fields("UnitValue1").Value.ToString
                                Case "2"
                                    Select Case rs2.Fields("EachMode").Value
                                        Case "0"
                                            ' Hour and minute are zero-padded by hand, so 9:05
                                            ' gives "09h05". For EachMode "0", Value2 must be
                                            ' dd/MM/yyyy text; any other format makes ParseExact
                                            ' throw, which ends the whole load with the tree only
                                            ' partly filled.
                                            sCaption = sCaption + "Le " & Date.ParseExact(rs2.Fields("Value2").Value, "dd/MM/yyyy", Nothing).ToShortDateString() & " à " & IIf(CDate(rs2.Fields("Hour2").Value).Hour.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Hour.ToString + "h" & IIf(CDate(rs2.Fields("Hour2").Value).Minute.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Minute.ToString
                                        Case "1"
                                            sCaption = sCaption + "Tous les jours à " & IIf(CDate(rs2.Fields("Hour2").Value).Hour.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Hour.ToString + "h" & IIf(CDate(rs2.Fields("Hour2").Value).Minute.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Minute.ToString
                                        Case "2"
                                            sCaption = sCaption + "Toutes les semaines à " & IIf(CDate(rs2.Fields("Hour2").Value).Hour.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Hour.ToString + "h" & IIf(CDate(rs2.Fields("Hour2").Value).Minute.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Minute.ToString
                                        Case "3"
                                            ' Monthly mode shows Value2 as the day of the month.
                                            ' The weekly caption above does not list any days.
                                            sCaption = sCaption + "Tous les mois le " + rs2.Fields("Value2").Value & " à " & IIf(CDate(rs2.Fields("Hour2").Value).Hour.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Hour.ToString + "h" & IIf(CDate(rs2.Fields("Hour2").Value).Minute.ToString.Length = 1, "0", "") & CDate(rs2.Fields("Hour2").Value).Minute.ToString
                                    End Select
                            End Select
                            ' When the schedule row is not found, rs2 is empty and no node is
                            ' added for it.
                            tn.Nodes.Add("P" & rs2.Fields("Code").Value.ToString, sCaption, 1, 1)
                        End If
                        rs2.Close()
                    Case "F"
                        Dim tn As TreeNode = tvTache.Nodes("T" & rs.Fields("CodeTache").Value.ToString)
                        ' The caption is the last segment after a backslash, so
                        ' "C:\Rapports\Ventes.rpt" shows "Ventes.rpt". A path with no backslash is
                        ' shown whole.
                        Dim sCaption As String = rs.Fields("CRFile").Value.ToString.Split(CChar("\"))(rs.Fields("CRFile").Value.ToString.Split(CChar("\")).Length - 1)
                        tn.Nodes.Add("F" & rs.Fields("CRFileCode").Value.ToString, sCaption, 2, 2)
                    Case "E"
                        Dim sCode As String = rs.Fields("CRExportCode").Value.ToString
                        ' The export node is attached under the task node and then the file node,
                        ' so that file row must already have been processed.
                        Dim tnf As TreeNode = tvTache.Nodes("T" & rs.Fields("CodeTache").Value.ToString).Nodes("F" & rs.Fields("CRFileCode").Value.ToString)
                        Dim sCaption As String = rs.Fields("CRExport").Value
                        Dim tn As TreeNode = tnf.Nodes.Add("E" & sCode, sCaption, 3, 3)
                        ' Exports for which clsExport.IsErrorsLoopBlocked returns True are drawn
                        ' in red.
                        If clsExport.IsErrorsLoopBlocked(sCode) Then
                            tn.ForeColor = Color.Red
                        End If
                End Select

                rs.MoveNext()

            End While

            tvTache.CollapseAll()

        Finally
            ' The tree is made visible again even when the query or a caption throws. rs is
            ' released here, but rs2 is only closed.
            tvTache.Visible = True
            tvTache.Dock = DockStyle.Fill

            tvTacheWait.Visible = False
            tvTacheWait.Dock = DockStyle.None

            If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
            If rs2.State = ObjectStateEnum.adStateOpen Then rs2.Close()
            rs = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Runs the reload only when isAfter is False. Setting SelectedNode below raises AfterSelect
    ''' again, and that nested call does nothing because isAfter is still True.
    ''' </summary>
    Private Sub tvTache_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvTache.AfterSelect
        Try
            If isAfter = False Then
                isAfter = True

                ' Keys of the node and up to two ancestors are saved before refreshTree, because
                ' the rebuild replaces every node object. Export "E7" under "F3" under "T1" is
                ' found again as Nodes("T1").Nodes("F3").Nodes("E7").
                Dim sCode As String = tvTache.SelectedNode.Name
                Dim sCodeParent As String = ""
                Dim sCodeParent2 As String = ""
                If Not IsNothing(tvTache.SelectedNode.Parent) Then
                    sCodeParent = tvTache.SelectedNode.Parent.Name
                    If Not IsNothing(tvTache.SelectedNode.Parent.Parent) Then
                        sCodeParent2 = tvTache.SelectedNode.Parent.Parent.Name
                    End If
                End If

                ' If a saved key is gone after the rebuild, the lookup yields Nothing. Reading
                ' SelectedNode.Level then throws, and the outer Catch shows the error and resets
                ' isAfter.
                refreshTree()

                If sCodeParent <> "" Then
                    If sCodeParent2 <> "" Then
                        tvTache.SelectedNode = tvTache.Nodes(sCodeParent2).Nodes(sCodeParent).Nodes(sCode)
                    Else
                        tvTache.SelectedNode = tvTache.Nodes(sCodeParent).Nodes(sCode)
                    End If
                Else
                    tvTache.SelectedNode = tvTache.Nodes(sCode)
                End If

                bEnr.Text = "<-- Mettre à jour"

                'TreeView traité , possibilité : dupliquer ou supprimer
                bSup.Enabled = True
                bDup.Enabled = True
                bExe.Enabled = True


                ' Level 0 is a task, level 1 a schedule or file, and level 2 an export. Each
                ' branch sets jetonEnCours around its load, and the empty Catch blocks make sure
                ' the flag is cleared even when loading fails. bNewExport is enabled only when a
                ' file or an export is selected.
                Select Case tvTache.SelectedNode.Level
                    Case 0
                        'Affichage des infos de la tâche sélectionnée
                        Try

                            jetonEnCours = True

                            'Gestion des statuts des boutons ajout
                            gbTache.Visible = True
                            gbPlanif.Visible = False
                            gbFile.Visible = False
                            gbExport.Visible = False

                            bNewTache.Enabled = True
                            bNewPlanif.Enabled = True
                            bNewFichier.Enabled = True
                            bNewExport.Enabled = False

                            selectedTache()

                        Catch ex As Exception

                        End Try
                        jetonEnCours = False
                    Case 1

                        'Gestion des statuts des boutons ajout
                        gbTache.Visible = False
                        gbExport.Visible = False

                        If tvTache.SelectedNode.ImageIndex = 1 Then
                            'Planification : affichage des planifications
                            Try
                                jetonEnCours = True

                                gbPlanif.Visible = True
                                gbFile.Visible = False

                                bNewTache.Enabled = True
                                bNewPlanif.Enabled = True
                                bNewFichier.Enabled = True
                                bNewExport.Enabled = False

                                selectedPlanif()

                            Catch ex As Exception

                            End Try
                            jetonEnCours = False

                        Else
                            'Planification : affichage des fichiers
                            Try
                                jetonEnCours = True

                                gbPlanif.Visible = False
                                gbFile.Visible = True

                                bNewTache.Enabled = True
                                bNewPlanif.Enabled = True
                                bNewFichier.Enabled = True
                                bNewExport.Enabled = True

                                selectedCRFile()

                            Catch ex As Exception
                            End Try
                            jetonEnCours = False
                        End If
                    Case 2

                        Try
                            jetonEnCours = True

                            'Gestion des statuts des boutons ajout
                            gbTache.Visible = False
                            gbPlanif.Visible = False
                            gbFile.Visible = False
                            gbExport.Visible = True

                            bNewTache.Enabled = True
                            bNewPlanif.Enabled = True
                            bNewFichier.Enabled = True
                            bNewExport.Enabled = True

                            'Empeche l'evenement de validation des données de la grid lors de la sélection d'un export
                            loadExport = True
                            Try
                                selectedExport()
                                loadExport = False
                            Catch ex As Exception
                                loadExport = False
                            End Try

                        Catch ex As Exception
                        End Try
                        jetonEnCours = False
                End Select
                ' isAfter is cleared only after the whole reload. The outer Catch also clears it,
                ' so one failure does not block later selections.
                isAfter = False
            End If

        Catch ex As Exception
            isAfter = False
            MsgBox("tvTache_AfterSelect : " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub


    ''' <summary>
    ''' When the user leaves a node, bEnr_Click is called with Nothing arguments before the new node
    ''' loads. This is skipped while isAfter is True, which covers clearing and programmatic
    ''' reselection, and when no node was selected before.
    ''' </summary>
    Private Sub tvTache_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvTache.BeforeSelect
        Try
            If loadExport = True Then
                'Empeche l'evenement de validation des données de la grid lors de la sélection d'un export
                e.Cancel = True
            Else
                If isAfter = False AndAlso tvTache.SelectedNode IsNot Nothing Then
                    bEnr_Click(Nothing, Nothing)
                End If
            End If

        Catch ex As Exception
            MsgBox("tvTache_BeforeSelect : " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last child of the file node, at index Count - 1. A file with no exports gives
    ''' index -1, and a missing task or file key gives a null reference. Both are caught, reported
    ''' by message box, and return Nothing.
    ''' </summary>
    Private Function getLastExportNode(ByVal CodeTache As String, ByVal CodeFile As String) As TreeNode
        Try
            Dim tnTache As String = "T" & CodeTache
            Dim tnFile As String = "F" & CodeFile
            getLastExportNode = tvTache.Nodes(tnTache).Nodes(tnFile).Nodes(tvTache.Nodes(tnTache).Nodes(tnFile).Nodes.Count - 1)
        Catch ex As Exception
            MsgBox("getLastExportNode : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            getLastExportNode = Nothing
        End Try
    End Function

#End Region

#Region "Objects"

    Private Sub selectedTache()
        Try

            Select Case tvTache.SelectedNode.Level

                Case 0
                    ' Every "T" is removed from the key, so "T12" gives the task code "12".
                    Dim sCodeTache As String = tvTache.SelectedNode.Name.Replace("T", "")
                    ' The task is loaded by its code, and only its Name and TimeOut are copied
                    ' into the form.
                    Dim myTask As New clsTask(sCodeTache, B1CrystalBox_Tools.AdocnParams, enExecMode.byCode)
                    myTask.Load()

                    tbTasksName.Text = myTask.Name
                    mtbTimeOut.Text = myTask.TimeOut.ToString
            End Select

        Catch ex As Exception
            MsgBox("selectedTache : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub gbPlanif_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gbPlanif.VisibleChanged
        ' The schedule's files are reloaded each time the schedule group becomes visible, for
        ' example when AfterSelect switches from another level to a schedule.
        If gbPlanif.Visible Then
            LoadFichiersPlanif()
        End If
    End Sub


#End Region

#Region "Form"

#Region "rbInterval_CheckedChanged"
    ''' <summary>
    ''' The interval option enables Value1 and its unit and disables the dated inputs; when it is
    ''' cleared, the reverse applies.
    ''' </summary>
    Private Sub rbInterval_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbInterval.CheckedChanged
        Try
            If rbInterval.Checked Then
                mtbValue1.Enabled = True
                cbUnitValue1.Enabled = True

                cbEachMode.Enabled = False
                cbValue2.Enabled = False
                dtpOneShot.Enabled = False
                gbJours.Enabled = False
                mtbHour2.Enabled = False

            Else
                mtbValue1.Enabled = False
                cbUnitValue1.Enabled = False

                cbEachMode.Enabled = True
                cbValue2.Enabled = True
                dtpOneShot.Enabled = True
                gbJours.Enabled = True
                mtbHour2.Enabled = True
            End If
        Catch ex As Exception
            MsgBox("IntervalChecked : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' This handler tests rbInterval.Checked, not rbPlanif.Checked, so it sets the same enabled
    ''' states as the handler above whichever radio fires. Unlike that handler, it leaves gbJours
    ''' unchanged.
    ''' </summary>
    Private Sub rbPlanif_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPlanif.CheckedChanged
        Try
            If rbInterval.Checked Then
                mtbValue1.Enabled = True
                cbUnitValue1.Enabled = True

                cbEachMode.Enabled = False
                cbValue2.Enabled = False
                dtpOneShot.Enabled = False
                mtbHour2.Enabled = False

            Else
                mtbValue1.Enabled = False
                cbUnitValue1.Enabled = False

                cbEachMode.Enabled = True
                cbValue2.Enabled = True
                dtpOneShot.Enabled = True
                mtbHour2.Enabled = True
            End If
        Catch ex As Exception
            MsgBox("PlanifChecked : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub
#End Region

#Region "cbUnitValue1_DropDown"
    Private Sub cbUnitValue1_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbUnitValue1.DropDown
        Try
            ' The unit list is filled by the shared tools helper each time it drops down.
            B1CrystalBox_Tools.cbUnitValue1_DropDown(cbUnitValue1, B1CrystalBox_Tools.enFormManager.frmPlanif)
        Catch ex As Exception
            MsgBox("InitUnitValue1 : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub
#End Region

#Region "cbEachMode_DropDown"
    Private Sub cbEachMode_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbEachMode.DropDown
        Try
            B1CrystalBox_Tools.cbEachMode_DropDown(cbEachMode, B1CrystalBox_Tools.enFormManager.frmPlanif)
        Catch ex As Exception
            MsgBox("InitEachMode : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try

    End Sub
#End Region

#Region "cbEachMode_SelectedIndexChanged"
    'Gestion de la saisie de la planif : chaque jour, semaine, mois
    Private Sub cbEachMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbEachMode.SelectedIndexChanged
        Try
            ' SelectedIndex 0 is a one-shot date, 1 daily, 2 weekly and 3 monthly. The date picker
            ' or the day combo is moved to mtbHour2's row so it takes that spot in the layout. The
            ' weekday group is shown only for weekly.
            Select Case cbEachMode.SelectedIndex

                Case 0 'aucun
                    dtpOneShot.Top = mtbHour2.Top
                    dtpOneShot.Visible = True
                    cbValue2.Visible = False
                    gbJours.Visible = False
                    Label7.Visible = True

                Case 1 'jour
                    dtpOneShot.Visible = False
                    cbValue2.Visible = False
                    gbJours.Visible = False
                    Label7.Visible = False

                Case 2 'semaine
                    dtpOneShot.Visible = False
                    cbValue2.Visible = False
                    gbJours.Visible = True
                    Label7.Visible = True

                Case 3 'mois
                    dtpOneShot.Visible = False
                    cbValue2.Top = mtbHour2.Top
                    cbValue2.Visible = True
                    gbJours.Visible = False
                    Label7.Visible = True

            End Select

        Catch ex As Exception
            MsgBox("ChangeEachMode : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub
#End Region

#Region "cbValue2_DropDown"
    Private Sub cbValue2_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbValue2.DropDown
        Try
            ' The list is rebuilt on every drop-down: days 1 to 31 in monthly mode, and left empty
            ' in every other mode.
            cbValue2.Items.Clear()

            Select Case cbEachMode.SelectedIndex
                Case 3
                    For i As Integer = 1 To 31 Step 1
                        cbValue2.Items.Add(i.ToString)
                    Next
            End Select

        Catch ex As Exception
            MsgBox("InitValue2 : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub
#End Region

#Region "dgvSeq"
    Private Sub dgvSeq_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSeq.CellValueChanged
        Try
            ' Mono : la ligne de saisie ne devient une ligne qu'après l'évènement, et une cellule combo
            ' reçoit le texte affiché au lieu de la valeur (ValueMember). Sous Windows, rien de tout cela.
            If e.RowIndex >= 0 AndAlso dgvSeq.Rows(e.RowIndex).IsNewRow Then dgvSeq.BeginInvoke(New Action(Sub() dgvSeq_CellValueChanged(sender, e))) : Exit Sub
            ' If the cell holds a Name from its combo list, it is replaced by that row's Code and
            ' the method exits. That assignment raises this event again with the Code, which
            ' matches no Name and reaches initExportDgvSeq. For example, a list row (Code "3",
            ' Name "Ventes") turns "Ventes" into "3" before the export setup runs.
            Dim oItem As DataRow = If(e.RowIndex < 0, Nothing, ItemDgvSeq(e.RowIndex, e.ColumnIndex, "Name", TryCast(dgvSeq.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, String)))
            If oItem IsNot Nothing Then dgvSeq.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = oItem("Code") : Exit Sub
            initExportDgvSeq(e.RowIndex, e.ColumnIndex)

        Catch ex As Exception
            MsgBox("dgvSeq_CellValueChanged : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mono n'affiche pas le nom (DisplayMember) d'une cellule combo mais sa valeur : le nom est
    ''' rendu ici, comme Windows le fait.
    ''' </summary>
    Private Sub dgvSeq_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles dgvSeq.CellFormatting
        ' The reverse of the Name-to-Code lookup: a stored Code is shown as its Name, and
        ' FormattingApplied stops further formatting.
        Dim oItem As DataRow = ItemDgvSeq(e.RowIndex, e.ColumnIndex, "Code", e.Value)
        If oItem IsNot Nothing Then e.Value = oItem("Name") : e.FormattingApplied = True
    End Sub

    ''' <summary>
    ''' Ligne de la liste (Code, Name) d'une cellule combo de dgvSeq dont la colonne pColonne vaut
    ''' pValeur ; Nothing pour une autre cellule ou une valeur absente de la liste.
    ''' </summary>
    Private Function ItemDgvSeq(ByVal iRow As Integer, ByVal iCol As Integer, ByVal pColonne As String, ByVal pValeur As Object) As DataRow
        ' Only columns 0 and 1 are looked up, and their cells are cast to
        ' DataGridViewComboBoxCell, so those two columns must be combo columns. Header rows and
        ' Nothing values return Nothing.
        If iRow < 0 OrElse iCol > 1 OrElse pValeur Is Nothing Then Return Nothing
        Dim oListe As DataTable = TryCast(CType(dgvSeq.Rows(iRow).Cells(iCol), DataGridViewComboBoxCell).DataSource, DataTable)
        If oListe Is Nothing Then Return Nothing
        ' Values are compared as strings, and the first matching list row wins.
        Return oListe.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) r(pColonne).ToString = pValeur.ToString)
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Handling DataError, even with an empty body, stops the grid from showing its default error
    ''' dialog when a cell value is not in its combo list.
    ''' </summary>
    Private Sub dgvSeq_DataError(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvSeq.DataError

    End Sub

    Private Sub cbSeq_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSeq.CheckedChanged
        ' The sequence grid is shown only while cbSeq is checked.
        If cbSeq.Checked Then
            dgvSeq.Visible = True
        Else
            dgvSeq.Visible = False
        End If
    End Sub
End Class
