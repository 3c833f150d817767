' Searches the planning data and lets the user jump to the matching item in the parent form's
' tree. Loading the form, the Clear and Search buttons, and Enter in either text box all lead to
' LoadSearch. LoadSearch builds one SQL query from the two filters, binds the result to DGVSearch
' and relabels its columns. A click on a grid cell then reads the hidden code columns of that row
' and selects the task, file or export node in _ParentForm.tvTache, so the form must be built with
' the planning form it steers.
Imports IXVINOR_ClassLib
Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports System.Windows.Forms

Public Class frmSearch

    ''' <summary>
    ''' Set once by the constructor and read only by the cell click handler to reach tvTache.
    ''' </summary>
    Dim _ParentForm As frmPlanif

    Public Sub New(ByRef pParentForm As frmPlanif)

        InitializeComponent()

        ' Mise à jour
        _ParentForm = pParentForm

    End Sub

    ''' <summary>
    ''' Running an empty search here fills the grid with every row as soon as the form opens.
    ''' </summary>
    Private Sub frmSearch_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Chargement en cours
        Clear()

    End Sub

    Private Sub BSearch_Click(sender As Object, e As EventArgs) Handles BSearch.Click

        LoadSearch(TBSearch.Text, TBLog.Text)

    End Sub

    Private Sub BClear_Click(sender As Object, e As EventArgs) Handles BClear.Click

        Clear()

    End Sub

    Private Sub BClose_Click(sender As Object, e As EventArgs) Handles BClose.Click

        Close()

    End Sub

    ''' <summary>
    ''' Column indexes follow the SELECT order of LoadSearch: 1 is the task name, 3 the file name,
    ''' and 5 and later are the export name, connection, date and last log. The hidden code columns
    ''' 0, 2 and 4 can't be clicked, and the header row (-1) is ignored.
    ''' </summary>
    Private Sub DGVSearch_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGVSearch.CellClick

        ' Vérification
        If e.RowIndex <> -1 Then

            ' Recherche
            Dim dCodeTask As String = String.Empty, dCodeFile As String = String.Empty, dCodeExport As String = String.Empty

            ' Tâche
            If e.ColumnIndex = 1 Then

                ' Tree nodes are keyed by a letter plus the code, as the selection below looks
                ' them up: T for tasks, F for files under a task, E for exports under a file.
                dCodeTask = DGVSearch.Rows(e.RowIndex).Cells("TaskCode").Value.ToString

            End If

            ' Fichier
            If e.ColumnIndex = 3 Then

                ' FileCode is 0 when the task has no file, so clicking the file name of such a row
                ' makes the check below clear all three codes and select nothing.
                dCodeTask = DGVSearch.Rows(e.RowIndex).Cells("TaskCode").Value.ToString
                dCodeFile = DGVSearch.Rows(e.RowIndex).Cells("FileCode").Value.ToString

            End If

            ' Export
            If e.ColumnIndex >= 5 Then

                ' On a row whose file has no export, ExportCode is 0 and all codes are cleared, so
                ' the tree selection is left unchanged.
                dCodeTask = DGVSearch.Rows(e.RowIndex).Cells("TaskCode").Value.ToString
                dCodeFile = DGVSearch.Rows(e.RowIndex).Cells("FileCode").Value.ToString
                dCodeExport = DGVSearch.Rows(e.RowIndex).Cells("ExportCode").Value.ToString

            End If

            ' Vérification d'un export
            If dCodeFile = "0" OrElse dCodeExport = "0" Then

                ' Pas d'export trouvé
                dCodeTask = String.Empty : dCodeFile = String.Empty : dCodeExport = String.Empty

            End If

            ' Focus dans le tv
            If Not String.IsNullOrEmpty(dCodeExport) Then

                ' Positionner l'export
                _ParentForm.tvTache.SelectedNode = _ParentForm.tvTache.Nodes("T" + dCodeTask).Nodes("F" + dCodeFile).Nodes("E" + dCodeExport)

            ElseIf Not String.IsNullOrEmpty(dCodeFile) Then

                ' Positionner le fichier
                _ParentForm.tvTache.SelectedNode = _ParentForm.tvTache.Nodes("T" + dCodeTask).Nodes("F" + dCodeFile)

            ElseIf Not String.IsNullOrEmpty(dCodeTask) Then

                ' Positionner la tâche
                _ParentForm.tvTache.SelectedNode = _ParentForm.tvTache.Nodes("T" + dCodeTask)

            End If

        End If

    End Sub

    Private Sub TBSearch_MouseHover(sender As Object, e As EventArgs) Handles TBSearch.MouseHover

        ' The listed fields match the five LIKE conditions that LoadSearch adds for this text box.
        ToolTip1.SetToolTip(TBSearch, "Recherche sur :" + vbCrLf + "- Tâche" + vbCrLf + "- Fichier" + vbCrLf + "- Export" + vbCrLf + "- Connexion" + vbCrLf + "- Dernier log")

    End Sub

    ''' <summary>
    ''' Enter in either box runs the same search as BSearch, and marking the key handled keeps the
    ''' Enter character from going on to the text box.
    ''' </summary>
    Private Sub TB_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TBSearch.KeyPress, TBLog.KeyPress

        If e.KeyChar = Chr(Keys.Enter) Then

            ' Recherche
            LoadSearch(TBSearch.Text, TBLog.Text)

            e.Handled = True

        End If

    End Sub

    ' Méthode
    Private Sub Clear()

        ' Initialisation
        LNbLigne.Text = String.Empty : TBSearch.Text = String.Empty : TBLog.Text = String.Empty
        ' Empty filters make LoadSearch add no condition after WHERE 1 = 1, so all rows come back.
        LoadSearch(String.Empty, String.Empty)

    End Sub

    ''' <summary>
    ''' pSearch matches the task, file or export name, the connection or the last log details, while
    ''' pLog matches any log of the export, not only the last one. Both are case-insensitive
    ''' substring matches, and an empty value skips its filter.
    ''' </summary>
    Private Sub LoadSearch(pSearch As String, pLog As String)

        ' The count label is cleared first and set only after success, so any error from the query
        ' or the grid setup shows in a message box and leaves it empty. On success it reads, for
        ' example, 0 ligne, 1 ligne or 3 lignes.
        Try

            ' Initialisation
            LNbLigne.Text = String.Empty

            ' Left joins keep tasks without files and files without exports, with code 0 and an
            ' empty name. T3 picks the log with the highest Code for each export, and T4 brings
            ' its date and details as the last log.
            Dim dQuery As String = "SELECT " +
                                   "T0.""Code"" AS ""TaskCode"" , " +
                                   "T0.""Name"" AS ""TaskName"" , " +
                                   "COALESCE(T1.""Code"", 0) AS ""FileCode"" , " +
                                   "COALESCE(T1.""Name"", '') AS ""FileName"" , " +
                                   "COALESCE(T2.""Code"", 0) AS ""ExportCode"" , " +
                                   "COALESCE(T2.""Name"", '') AS ""ExportName"" , " +
                                   "COALESCE(T2.""DB"", '') AS ""Connexion"" , " +
                                   "T4.""ExportDateTime"" AS ""ExportDateTime"" , " +
                                   "COALESCE(T4.""Details"", '') AS ""Details"" " +
                                   "FROM " +
                                   """Tasks"" T0 " +
                                   "LEFT JOIN ""CRFiles"" T1 ON T0.""Code"" = T1.""TaskCode"" " +
                                   "LEFT JOIN ""CRExports"" T2 ON T1.""Code"" = T2.""CRFileCode"" " +
                                   "LEFT JOIN " +
                                   "( " +
                                       "SELECT " +
                                       """CRExportCode"", " +
                                       "MAX(""Code"") AS ""MaxCode"" " +
                                       "FROM ""Logs"" " +
                                       "GROUP BY ""CRExportCode"" " +
                                   ") T3 ON T2.""Code"" = T3.""CRExportCode"" " +
                                   "LEFT JOIN ""Logs"" T4 ON T3.""MaxCode"" = T4.""Code"" " +
                                   "WHERE 1 = 1 "

            ' Filtres
            If Not String.IsNullOrEmpty(pSearch) Then

                ' Doubling single quotes keeps the text inside its SQL string literal, for example
                ' l'export becomes l''export.
                Dim dSearch As String = pSearch.Replace("'", "''")

                dQuery = dQuery + "AND ( " +
                                  "UPPER(T0.""Name"") LIKE '%' || UPPER('" + dSearch + "') || '%' OR " +
                                  "UPPER(T1.""Name"") LIKE '%' || UPPER('" + dSearch + "') || '%' OR " +
                                  "UPPER(T2.""Name"") LIKE '%' || UPPER('" + dSearch + "') || '%' OR " +
                                  "UPPER(T2.""DB"") LIKE '%' || UPPER('" + dSearch + "') || '%' OR " +
                                  "UPPER(T4.""Details"") LIKE '%' || UPPER('" + dSearch + "') || '%' " +
                                  ") "

            End If

            If Not String.IsNullOrEmpty(pLog) Then

                Dim dLog As String = pLog.Replace("'", "''")

                ' Rows without an export have a NULL T2 code, which IN never matches, so a log
                ' filter drops them.
                dQuery = dQuery + "AND T2.""Code"" IN ( " +
                                  "SELECT DISTINCT ""CRExportCode"" " +
                                  "FROM ""Logs"" " +
                                  "WHERE UPPER(""Details"") LIKE '%' || UPPER('" + dLog + "') || '%' " +
                                  ") "

            End If

            ' When IsHanaParamsCon is false, every || in the finished query text is rewritten to +
            ' before it runs.
            dQuery = dQuery + "ORDER BY T0.""Name"", T1.""Name"", T2.""Name"""

            ' HANA
            If Not IsHanaParamsCon Then dQuery = dQuery.Replace("||", "+")

            ' Chargement dans un DT
            Dim dDTSearch As DataTable = ADOTools.QueryToDataTable(dQuery, AdocnParams, "Search")

            ' Chargement dans le grid
            DGVSearch.DataSource = dDTSearch

            ' Paramétrage du grid
            DGVSearch.Columns("TaskCode").Visible = False
            ' Grid columns are generated from the DataTable, so these names must stay the aliases
            ' used in the SELECT.
            DGVSearch.Columns("TaskName").HeaderText = "Tâche"
            DGVSearch.Columns("TaskName").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

            DGVSearch.Columns("FileCode").Visible = False
            DGVSearch.Columns("FileName").HeaderText = "Fichier"
            DGVSearch.Columns("FileName").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

            DGVSearch.Columns("ExportCode").Visible = False
            DGVSearch.Columns("ExportName").HeaderText = "Export"
            DGVSearch.Columns("ExportName").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

            DGVSearch.Columns("Connexion").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

            DGVSearch.Columns("ExportDateTime").HeaderText = "Date du dernier log"
            DGVSearch.Columns("ExportDateTime").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

            DGVSearch.Columns("Details").HeaderText = "Dernier log"
            ' Details gets a fixed width of 200 that the user can resize, while the other visible
            ' columns size to their content.
            DGVSearch.Columns("Details").Width = 200
            DGVSearch.Columns("Details").Resizable = DataGridViewTriState.True

            ' Affichage du nb de lignes
            LNbLigne.Text = dDTSearch.Rows.Count.ToString() + " ligne" + IIf(dDTSearch.Rows.Count > 1, "s", String.Empty)

        Catch ex As Exception

            ' Affichage de l'erreur
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

End Class
