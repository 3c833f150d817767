' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the grid item, showing a DataTable.
' Its columns are those of the data table (rebuilt, with default settings, when the table gets new
' columns). With CollapseLevel n, the first n columns group the rows as a tree: a group row opens
' each new value of those columns, and the data rows are its leaves; groups start expanded.

Public Class Grid
    Inherits UiObject

    Private _DataTable As DataTable
    Private _CollapseLevel As Integer = 0

    Public ReadOnly Property Columns As GridColumns
    Public ReadOnly Property Rows As GridRows
    Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_None

    Friend Sub New()
        Columns = New GridColumns(Me)
        Rows = New GridRows(Me)
    End Sub

    Public Property DataTable As DataTable
        Get
            Return _DataTable
        End Get
        Set(value As DataTable)
            _DataTable = value
            Rows.Reload()
        End Set
    End Property

    Public Property CollapseLevel As Integer
        Get
            Return _CollapseLevel
        End Get
        Set(value As Integer)
            _CollapseLevel = value
            Rows.Reload()
        End Set
    End Property

    ''' <summary>
    ''' The data table row shown on a grid row; -1 for a group row.
    ''' </summary>
    Public Function GetDataTableRowIndex(ByVal rowIndex As Integer) As Integer
        Return Rows.DataRowOf(rowIndex)
    End Function

    ''' <summary>
    ''' Each visible column gets the width of its longest text (title or cell), at 7 pixels a
    ''' character plus a margin.
    ''' </summary>
    Public Sub AutoResizeColumns()
        ' These widths are this stub's estimate, not the client's measured text. For example, a
        ' title of 5 characters whose longest cell text has 12 characters gives 12 * 7 + 10 = 94
        ' pixels.
        For iCol As Integer = 0 To Columns.Count - 1
            Dim oColumn As GridColumn = Columns.Item(iCol)
            Dim iLength As Integer = oColumn.TitleObject.Caption.Length
            For iRow As Integer = 0 To DataTable.Rows.Count - 1
                iLength = Math.Max(iLength, CStr(DataTable.GetValue(iCol, iRow)).Length)
            Next
            oColumn.Width = iLength * 7 + 10
        Next
    End Sub
End Class

Friend Class GridColumnState
    Friend Name As String
    Friend Caption As String
    Friend Type As BoGridColumnType = BoGridColumnType.gct_EditText
    Friend Editable As Boolean = True
    Friend Visible As Boolean = True
    Friend Width As Integer = 80
    Friend RightJustified As Boolean = False
    Friend ReadOnly ValidValues As New ValidValues
    Friend DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
End Class

Public Class GridColumns
    Inherits UiObject
    Implements IEnumerable

    Private ReadOnly _Grid As Grid
    Private ReadOnly _States As New List(Of GridColumnState)
    Private _ColumnsVersion As Integer = -1
    Private _Table As DataTable

    Friend Sub New(pGrid As Grid)
        _Grid = pGrid
    End Sub

    Private Sub Sync()
        Dim oTable As DataTable = _Grid.DataTable
        If oTable Is Nothing Then
            _States.Clear()
            _Table = Nothing
            Exit Sub
        End If
        If oTable Is _Table AndAlso oTable.ColumnsVersion = _ColumnsVersion Then Exit Sub
        _States.Clear()
        For Each oColumn As DataColumn In oTable.Columns
            _States.Add(New GridColumnState With {.Name = oColumn.Name, .Caption = oColumn.Name})
        Next
        _Table = oTable
        _ColumnsVersion = oTable.ColumnsVersion
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Sync()
            Return _States.Count
        End Get
    End Property

    ''' <summary>
    ''' By unique ID (the data table column name) or by position; a combo box column comes as a
    ''' ComboBoxColumn.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As GridColumn
        Sync()
        Dim oState As GridColumnState = Nothing
        If TypeOf Index Is String Then
            For Each oCandidate As GridColumnState In _States
                If oCandidate.Name = CStr(Index) Then oState = oCandidate
            Next
            If oState Is Nothing Then Throw New Exception("Colonne introuvable [" & CStr(Index) & "]")
        Else
            oState = _States(CInt(Index))
        End If
        Return Wrap(oState)
    End Function

    Private Shared Function Wrap(pState As GridColumnState) As GridColumn
        If pState.Type = BoGridColumnType.gct_ComboBox Then Return New ComboBoxColumn(pState)
        Return New GridColumn(pState)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Sync()
        Dim oList As New List(Of GridColumn)
        For Each oState As GridColumnState In _States
            oList.Add(Wrap(oState))
        Next
        Return oList.GetEnumerator()
    End Function
End Class

Public Class GridColumn
    Inherits UiObject

    Friend ReadOnly State As GridColumnState

    Friend Sub New(pState As GridColumnState)
        State = pState
    End Sub

    Public ReadOnly Property UniqueID As String
        Get
            Return State.Name
        End Get
    End Property

    Public Property Type As BoGridColumnType
        Get
            Return State.Type
        End Get
        Set(value As BoGridColumnType)
            State.Type = value
        End Set
    End Property

    Public Property Editable As Boolean
        Get
            Return State.Editable
        End Get
        Set(value As Boolean)
            State.Editable = value
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return State.Visible
        End Get
        Set(value As Boolean)
            State.Visible = value
        End Set
    End Property

    Public Property Width As Integer
        Get
            Return State.Width
        End Get
        Set(value As Integer)
            State.Width = value
        End Set
    End Property

    Public Property RightJustified As Boolean
        Get
            Return State.RightJustified
        End Get
        Set(value As Boolean)
            State.RightJustified = value
        End Set
    End Property

    Public ReadOnly Property TitleObject As ColumnTitle
        Get
            Return New ColumnTitle(State)
        End Get
    End Property
End Class

Public Class ComboBoxColumn
    Inherits GridColumn

    Friend Sub New(pState As GridColumnState)
        MyBase.New(pState)
    End Sub

    Public ReadOnly Property ValidValues As ValidValues
        Get
            Return State.ValidValues
        End Get
    End Property

    ''' <summary>
    ''' Whether the cells show the value, its description or both.
    ''' </summary>
    Public Property DisplayType As BoComboDisplayType
        Get
            Return State.DisplayType
        End Get
        Set(value As BoComboDisplayType)
            State.DisplayType = value
        End Set
    End Property
End Class

Public Class ColumnTitle
    Inherits UiObject

    Private ReadOnly _State As GridColumnState

    Friend Sub New(pState As GridColumnState)
        _State = pState
    End Sub

    Public Property Caption As String
        Get
            Return _State.Caption
        End Get
        Set(value As String)
            _State.Caption = value
        End Set
    End Property
End Class

''' <summary>
''' The rows the grid shows, by index; group rows come first in their group.
''' </summary>
Public Class GridRows
    Inherits UiObject

    Private Class GridRow
        Friend DataRow As Integer
        Friend Parent As Integer
        Friend Expanded As Boolean = True
    End Class

    Private ReadOnly _Grid As Grid
    Private ReadOnly _All As New List(Of GridRow)
    Private ReadOnly _Shown As New List(Of Integer)
    Private _Table As DataTable
    Private _Version As Integer = -1

    Public ReadOnly Property SelectedRows As SelectedRows

    Friend Sub New(pGrid As Grid)
        _Grid = pGrid
        SelectedRows = New SelectedRows(Me)
    End Sub

    Friend Sub Sync()
        If _Grid.DataTable IsNot _Table OrElse (_Table IsNot Nothing AndAlso _Table.Version <> _Version) Then Reload()
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from the data table; the selection is cleared.
    ''' </summary>
    Friend Sub Reload()
        _All.Clear()
        SelectedRows.Clear()
        _Table = _Grid.DataTable
        If _Table IsNot Nothing Then
            _Version = _Table.Version
            Dim iLevels As Integer = Math.Min(_Grid.CollapseLevel, _Table.Columns.Count)
            Dim iGroups(iLevels - 1) As Integer
            For iData As Integer = 0 To _Table.Rows.Count - 1
                Dim iParent As Integer = -1
                Dim bNew As Boolean = (iData = 0)
                For iLevel As Integer = 0 To iLevels - 1
                    If Not bNew AndAlso Not Object.Equals(_Table.GetValue(iLevel, iData), _Table.GetValue(iLevel, iData - 1)) Then bNew = True
                    If bNew Then
                        _All.Add(New GridRow With {.DataRow = -1, .Parent = iParent})
                        iGroups(iLevel) = _All.Count - 1
                    End If
                    iParent = iGroups(iLevel)
                Next
                _All.Add(New GridRow With {.DataRow = iData, .Parent = iParent})
            Next
        End If
        Show()
    End Sub

    Private Sub Show()
        _Shown.Clear()
        For i As Integer = 0 To _All.Count - 1
            Dim bShown As Boolean = True
            Dim iParent As Integer = _All(i).Parent
            While iParent >= 0
                If Not _All(iParent).Expanded Then bShown = False
                iParent = _All(iParent).Parent
            End While
            If bShown Then _Shown.Add(i)
        Next
    End Sub

    Private Function Row(pRowIndex As Integer) As GridRow
        Sync()
        If pRowIndex < 0 OrElse pRowIndex >= _Shown.Count Then Throw New Exception("Ligne hors de la grille [" & pRowIndex.ToString & "]")
        Return _All(_Shown(pRowIndex))
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Sync()
            Return _Shown.Count
        End Get
    End Property

    Public Function IsLeaf(ByVal rowIndex As Integer) As Boolean
        Return Row(rowIndex).DataRow >= 0
    End Function

    Public Function IsExpanded(ByVal rowIndex As Integer) As Boolean
        Dim oRow As GridRow = Row(rowIndex)
        Return oRow.DataRow < 0 AndAlso oRow.Expanded
    End Function

    ''' <summary>
    ''' The client's GridRows also has Collapse, ExpandAll and CollapseAll, and none of them exist
    ''' here. Reload leaves every group open and nothing here closes one, so in this stub every
    ''' group row stays expanded.
    ''' </summary>
    Public Sub Expand(ByVal rowIndex As Integer)
        Row(rowIndex).Expanded = True
        Show()
    End Sub

    ''' <summary>
    ''' The group row holding a row; -1 at the top level.
    ''' </summary>
    Public Function GetParent(ByVal rowIndex As Integer) As Integer
        Dim iParent As Integer = Row(rowIndex).Parent
        If iParent < 0 Then Return -1
        Return _Shown.IndexOf(iParent)
    End Function

    Public Function IsSelected(ByVal rowIndex As Integer) As Boolean
        Return SelectedRows.Contains(rowIndex)
    End Function

    Friend Function DataRowOf(pRowIndex As Integer) As Integer
        Return Row(pRowIndex).DataRow
    End Function
End Class

Public Class SelectedRows
    Inherits UiObject

    Private ReadOnly _Rows As GridRows
    Private ReadOnly _Selected As New List(Of Integer)

    Friend Sub New(pRows As GridRows)
        _Rows = pRows
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            _Rows.Sync()
            Return _Selected.Count
        End Get
    End Property

    ''' <summary>
    ''' The grid row at that position (0-based) among the selected rows, in selection order or in
    ''' row order.
    ''' </summary>
    Public Function Item(ByVal Index As Object, Optional ByVal OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
        _Rows.Sync()
        If OrderType = BoOrderType.ot_RowOrder Then
            Dim oSorted As New List(Of Integer)(_Selected)
            oSorted.Sort()
            Return oSorted(CInt(Index))
        End If
        Return _Selected(CInt(Index))
    End Function

    Public Sub Add(ByVal rowIndex As Integer)
        If rowIndex < 0 OrElse rowIndex >= _Rows.Count Then Throw New Exception("Ligne hors de la grille [" & rowIndex.ToString & "]")
        If Not _Selected.Contains(rowIndex) Then _Selected.Add(rowIndex)
    End Sub

    Public Sub AddRange(ByVal startRowIndex As Integer, ByVal Count As Integer)
        For i As Integer = startRowIndex To startRowIndex + Count - 1
            Add(i)
        Next
    End Sub

    Public Sub Remove(ByVal rowIndex As Integer)
        _Selected.Remove(rowIndex)
    End Sub

    Public Sub Clear()
        _Selected.Clear()
    End Sub

    Friend Function Contains(pRowIndex As Integer) As Boolean
        Return _Selected.Contains(pRowIndex)
    End Function
End Class
