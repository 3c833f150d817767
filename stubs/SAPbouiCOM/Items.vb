' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the items of a form and their
' specific part (Item.Specific) by item type. Items bound to a user data source read and write its
' value; the others keep their own.

Public Class Items
    Inherits UiObject
    Implements IEnumerable

    Private ReadOnly _Form As Form
    Private ReadOnly _List As New List(Of Item)

    Friend Sub New(pForm As Form)
        _Form = pForm
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' By unique ID, or by position (0-based).
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Item
        If TypeOf Index Is String Then
            For Each oItem As Item In _List
                If oItem.UniqueID = CStr(Index) Then Return oItem
            Next
            Throw New Exception("Item - Elément invalide [" & CStr(Index) & "]")
        End If
        Return _List(CInt(Index))
    End Function

    Public Function Add(ByVal UID As String, ByVal Type As BoFormItemTypes) As Item
        For Each oItem As Item In _List
            If oItem.UniqueID = UID Then Throw New Exception("Item - Existe déjà [" & UID & "]")
        Next
        Dim oNew As New Item(_Form, UID, Type)
        _List.Add(oNew)
        Return oNew
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _List.GetEnumerator()
    End Function
End Class

Public Class Item
    Inherits UiObject

    Private ReadOnly _Form As Form

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    ''' <summary>
    ''' The object of the item's type: EditText, StaticText, Button, CheckBox, OptionBtn, ComboBox,
    ''' ButtonCombo, Grid or Matrix; Nothing for the other types (folders, frames, pictures...).
    ''' </summary>
    Public ReadOnly Property Specific As Object
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer = 80
    Public Property Height As Integer = 14
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean = True
    Public Property DisplayDesc As Boolean

    Friend Sub New(pForm As Form, pUID As String, pType As BoFormItemTypes)
        _Form = pForm
        UniqueID = pUID
        Type = pType
        Select Case pType
            Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : Specific = New EditText(pForm)
            Case BoFormItemTypes.it_STATIC : Specific = New StaticText
            Case BoFormItemTypes.it_BUTTON : Specific = New Button
            Case BoFormItemTypes.it_CHECK_BOX : Specific = New CheckBox(pForm)
            Case BoFormItemTypes.it_OPTION_BUTTON : Specific = New OptionBtn(pForm)
            Case BoFormItemTypes.it_COMBO_BOX : Specific = New ComboBox(pForm)
            Case BoFormItemTypes.it_BUTTON_COMBO : Specific = New ButtonCombo
            Case BoFormItemTypes.it_GRID : Specific = New Grid
            Case BoFormItemTypes.it_MATRIX : Specific = New Matrix
        End Select
    End Sub

    ''' <summary>
    ''' A grid is redrawn from its data table.
    ''' </summary>
    Public Sub Refresh()
        If TypeOf Specific Is Grid Then CType(Specific, Grid).Rows.Reload()
    End Sub

    ''' <summary>
    ''' Clicks the item as the user would: et_CLICK (or et_DOUBLE_CLICK), then et_ITEM_PRESSED on
    ''' buttons, check boxes and option buttons, each with a before and an after pass; a handler
    ''' cancelling a before pass stops the click. A pressed check box toggles, an option button
    ''' gets selected, button "2" closes the form, and button "1" closes it in OK mode. A right
    ''' click raises RightClickEvent.
    ''' </summary>
    Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular)
        Dim oApp As Application = _Form.App
        If ClickType = BoCellClickType.ct_Right Then
            If oApp.RaiseRightClickEvent(_Form, UniqueID, True) Then oApp.RaiseRightClickEvent(_Form, UniqueID, False)
            Exit Sub
        End If
        Dim eClick As BoEventTypes = If(ClickType = BoCellClickType.ct_Double, BoEventTypes.et_DOUBLE_CLICK, BoEventTypes.et_CLICK)
        If Not oApp.RaiseItemEvent(_Form, UniqueID, eClick, True) Then Exit Sub
        oApp.RaiseItemEvent(_Form, UniqueID, eClick, False)
        If Not Enabled OrElse Not (TypeOf Specific Is Button OrElse TypeOf Specific Is CheckBox OrElse TypeOf Specific Is OptionBtn) Then Exit Sub
        If Not oApp.RaiseItemEvent(_Form, UniqueID, BoEventTypes.et_ITEM_PRESSED, True) Then Exit Sub
        If TypeOf Specific Is CheckBox Then CType(Specific, CheckBox).Checked = Not CType(Specific, CheckBox).Checked
        If TypeOf Specific Is OptionBtn Then CType(Specific, OptionBtn).Selected = True
        oApp.RaiseItemEvent(_Form, UniqueID, BoEventTypes.et_ITEM_PRESSED, False)
        If TypeOf Specific Is Button AndAlso (UniqueID = "2" OrElse (UniqueID = "1" AndAlso _Form.Mode = BoFormMode.fm_OK_MODE)) Then
            If Not _Form.IsClosed Then _Form.Close()
        End If
    End Sub
End Class

''' <summary>
''' Where an item's value lives: in a user data source of the form when bound, else in the item.
''' </summary>
Public Class DataBind
    Inherits UiObject

    Public ReadOnly Property DataBound As Boolean
    Public ReadOnly Property TableName As String = ""
    Public ReadOnly Property [Alias] As String = ""

    Public Sub SetBound(ByVal Bound As Boolean, Optional ByVal TableName As String = "", Optional ByVal [Alias] As String = "")
        _DataBound = Bound
        _TableName = TableName
        _Alias = [Alias]
    End Sub
End Class

''' <summary>
''' The value of a bound item is that of its user data source; an unbound item keeps its own.
''' </summary>
Public MustInherit Class BoundSpecific
    Inherits UiObject

    Private ReadOnly _Form As Form
    Private _OwnValue As String = ""

    Public ReadOnly Property DataBind As New DataBind

    Friend Sub New(pForm As Form)
        _Form = pForm
    End Sub

    Friend Property BoundValue As String
        Get
            If DataBind.DataBound AndAlso DataBind.TableName = "" Then Return _Form.DataSources.UserDataSources.Item(DataBind.Alias).ValueEx
            Return _OwnValue
        End Get
        Set(value As String)
            If DataBind.DataBound AndAlso DataBind.TableName = "" Then
                _Form.DataSources.UserDataSources.Item(DataBind.Alias).ValueEx = value
            Else
                _OwnValue = value
            End If
        End Set
    End Property
End Class

Public Class EditText
    Inherits BoundSpecific

    Public Property Active As Boolean

    Friend Sub New(pForm As Form)
        MyBase.New(pForm)
    End Sub

    Public Property [String] As String
        Get
            Return BoundValue
        End Get
        Set(value As String)
            BoundValue = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return BoundValue
        End Get
        Set(value As String)
            BoundValue = value
        End Set
    End Property
End Class

Public Class StaticText
    Inherits UiObject

    Public Property Caption As String = ""
End Class

Public Class Button
    Inherits UiObject

    Public Property Caption As String = ""
End Class

Public Class CheckBox
    Inherits BoundSpecific

    Public Property Caption As String = ""
    Public Property ValOn As String = "Y"
    Public Property ValOff As String = "N"

    Friend Sub New(pForm As Form)
        MyBase.New(pForm)
    End Sub

    Public Property Checked As Boolean
        Get
            Return BoundValue = ValOn
        End Get
        Set(value As Boolean)
            BoundValue = If(value, ValOn, ValOff)
        End Set
    End Property
End Class

Public Class OptionBtn
    Inherits BoundSpecific

    Public Property Caption As String = ""
    Public Property ValOn As String = "1"
    Public Property ValOff As String = "0"

    Friend Sub New(pForm As Form)
        MyBase.New(pForm)
    End Sub

    ''' <summary>
    ''' Option buttons of a group share one data source: the selected one writes its ValOn there.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return BoundValue = ValOn
        End Get
        Set(value As Boolean)
            If value Then
                BoundValue = ValOn
            ElseIf BoundValue = ValOn Then
                BoundValue = ValOff
            End If
        End Set
    End Property
End Class

Public Class ComboBox
    Inherits BoundSpecific

    Public ReadOnly Property ValidValues As New ValidValues
    Public Property ExpandType As BoExpandType = BoExpandType.et_ValueDescription

    Friend Sub New(pForm As Form)
        MyBase.New(pForm)
    End Sub

    ''' <summary>
    ''' The valid value holding the combo's value, or Nothing.
    ''' </summary>
    Public ReadOnly Property Selected As ValidValue
        Get
            Return ValidValues.Find(BoundValue, BoSearchKey.psk_ByValue)
        End Get
    End Property

    Public ReadOnly Property Value As String
        Get
            Return BoundValue
        End Get
    End Property

    Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
        BoundValue = ValidValues.Locate(Index, SearchKey).Value
    End Sub
End Class

Public Class ButtonCombo
    Inherits UiObject

    Public Property Caption As String = ""
    Public ReadOnly Property ValidValues As New ValidValues
End Class

''' <summary>
''' A matrix item; the suite holds references to it and uses nothing else.
''' </summary>
Public Class Matrix
    Inherits UiObject
End Class

Public Class ValidValues
    Inherits UiObject
    Implements IEnumerable

    Private ReadOnly _List As New List(Of ValidValue)

    Public ReadOnly Property Count As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As ValidValue
        If TypeOf Index Is String Then Return Locate(Index, BoSearchKey.psk_ByValue)
        Return _List(CInt(Index))
    End Function

    Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
        If Find(Value, BoSearchKey.psk_ByValue) IsNot Nothing Then Throw New Exception("Valeur valide déjà présente [" & Value & "]")
        Dim oNew As New ValidValue(Value, Description)
        _List.Add(oNew)
        Return oNew
    End Function

    Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        _List.Remove(Locate(Index, SearchKey))
    End Sub

    Friend Function Find(pIndex As Object, pSearchKey As BoSearchKey) As ValidValue
        If pSearchKey = BoSearchKey.psk_Index Then
            If IsNumeric(pIndex) AndAlso CInt(pIndex) >= 0 AndAlso CInt(pIndex) < _List.Count Then Return _List(CInt(pIndex))
            Return Nothing
        End If
        For Each oValue As ValidValue In _List
            If If(pSearchKey = BoSearchKey.psk_ByDescription, oValue.Description, oValue.Value) = CStr(pIndex) Then Return oValue
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' As the client does: a value not found by value is searched by description, and the other
    ''' way round; an index that is not a number is taken as a value.
    ''' </summary>
    Friend Function Locate(pIndex As Object, pSearchKey As BoSearchKey) As ValidValue
        Dim oFound As ValidValue
        Select Case pSearchKey
            Case BoSearchKey.psk_Index
                oFound = If(IsNumeric(pIndex), Find(pIndex, BoSearchKey.psk_Index), Find(pIndex, BoSearchKey.psk_ByValue))
            Case BoSearchKey.psk_ByDescription
                oFound = If(Find(pIndex, BoSearchKey.psk_ByDescription), Find(pIndex, BoSearchKey.psk_ByValue))
            Case Else
                oFound = If(Find(pIndex, BoSearchKey.psk_ByValue), Find(pIndex, BoSearchKey.psk_ByDescription))
        End Select
        If oFound Is Nothing Then Throw New Exception("Valeur valide introuvable [" & CStr(pIndex) & "]")
        Return oFound
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _List.GetEnumerator()
    End Function
End Class

Public Class ValidValue
    Inherits UiObject

    Public ReadOnly Property Value As String
    Public ReadOnly Property Description As String

    Friend Sub New(pValue As String, pDescription As String)
        Value = pValue
        Description = pDescription
    End Sub
End Class
