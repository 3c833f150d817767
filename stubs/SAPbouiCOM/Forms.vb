' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the open forms of the client.
' Forms come from the form XML (SRF) given to Application.LoadBatchActions, or from Forms.Add; the
' main menu form (type 169) is always open, as in the client. A form's outer size is its client
' size plus the window frame of the stand-in client (16 x 38).

Imports System.Xml

Public Class Forms
    Inherits UiObject

    Private ReadOnly _App As Application
    Private ReadOnly _List As New List(Of Form)
    Private _Active As Form

    Friend Sub New(pApp As Application)
        _App = pApp
    End Sub

    Friend Sub OpenMainMenu()
        Dim oMainMenu As New Form(_App, "169", "169", BoFormBorderStyle.fbs_Sizable)
        oMainMenu.Title = "Menu principal"
        AddForm(oMainMenu)
        oMainMenu.Visible = True
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            SyncLock _List
                Return _List.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' By unique ID, or by position (0-based).
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Form
        SyncLock _List
            If TypeOf Index Is String Then
                For Each oForm As Form In _List
                    If oForm.UniqueID = CStr(Index) Then Return oForm
                Next
                Throw New Exception("Form - Formulaire invalide [" & CStr(Index) & "]")
            End If
            Return _List(CInt(Index))
        End SyncLock
    End Function

    Public ReadOnly Property ActiveForm As Form
        Get
            Return _Active
        End Get
    End Property

    ''' <summary>
    ''' The Count-th (1-based) open form of that type, in the order they were opened.
    ''' </summary>
    Public Function GetFormByTypeAndCount(ByVal Type As Integer, ByVal Count As Integer) As Form
        SyncLock _List
            Dim iFound As Integer = 0
            For Each oForm As Form In _List
                If oForm.TypeEx = Type.ToString Then
                    iFound += 1
                    If iFound = Count Then Return oForm
                End If
            Next
        End SyncLock
        Throw New Exception("Form - Formulaire introuvable (type " & Type.ToString & ", instance " & Count.ToString & ")")
    End Function

    ''' <summary>
    ''' An empty, hidden form: FormUID is its unique ID, FormType its type.
    ''' </summary>
    Public Function Add(ByVal FormUID As String, Optional ByVal WinType As BoFormTypes = BoFormTypes.ft_Sizable, Optional ByVal FormType As Integer = -1) As Form
        Dim oForm As New Form(_App, FormUID, FormType.ToString, CType(WinType, BoFormBorderStyle))
        AddForm(oForm)
        Return oForm
    End Function

    Friend Sub AddForm(pForm As Form)
        SyncLock _List
            For Each oForm As Form In _List
                If oForm.UniqueID = pForm.UniqueID Then Throw New Exception("Form - Existe déjà [" & pForm.UniqueID & "]")
            Next
            _List.Add(pForm)
        End SyncLock
    End Sub

    Friend Sub RemoveForm(pForm As Form)
        SyncLock _List
            _List.Remove(pForm)
            If _Active Is pForm Then
                _Active = Nothing
                For i As Integer = _List.Count - 1 To 0 Step -1
                    If _List(i).Visible Then
                        _Active = _List(i)
                        Exit For
                    End If
                Next
            End If
        End SyncLock
    End Sub

    Friend Sub Activate(pForm As Form)
        _Active = pForm
    End Sub

    Friend ReadOnly Property ActiveFormOrNothing As Form
        Get
            Return _Active
        End Get
    End Property

    ''' <summary>
    ''' Closes every form but the main menu.
    ''' </summary>
    Friend Sub CloseAll()
        Dim oOpen As List(Of Form)
        SyncLock _List
            oOpen = New List(Of Form)(_List)
        End SyncLock
        For Each oForm As Form In oOpen
            If oForm.TypeEx <> "169" Then oForm.Close()
        Next
    End Sub
End Class

Public Class Form
    Inherits UiObject

    Private Const FrameWidth As Integer = 16
    Private Const FrameHeight As Integer = 38

    Friend ReadOnly App As Application
    Private _Visible As Boolean = False
    Private _Closed As Boolean = False
    Private _FreezeCount As Integer = 0
    Private ReadOnly _DisabledMenus As New HashSet(Of String)

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property TypeEx As String
    Public Property Title As String = ""
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property ClientWidth As Integer = 300
    Public Property ClientHeight As Integer = 200
    Public Property MaxWidth As Integer
    Public Property MaxHeight As Integer
    Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
    Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
    Public Property BorderStyle As BoFormBorderStyle
    Public Property AutoManaged As Boolean
    Public ReadOnly Property Items As Items
    Public ReadOnly Property DataSources As FormDataSources
    Public ReadOnly Property Settings As New FormSettings

    Friend Sub New(pApp As Application, pUniqueID As String, pTypeEx As String, pBorderStyle As BoFormBorderStyle)
        App = pApp
        UniqueID = pUniqueID
        TypeEx = pTypeEx
        BorderStyle = pBorderStyle
        Items = New Items(Me)
        DataSources = New FormDataSources(Me)
    End Sub

    Public Property Width As Integer
        Get
            Return ClientWidth + FrameWidth
        End Get
        Set(value As Integer)
            ClientWidth = value - FrameWidth
        End Set
    End Property

    Public Property Height As Integer
        Get
            Return ClientHeight + FrameHeight
        End Get
        Set(value As Integer)
            ClientHeight = value - FrameHeight
        End Set
    End Property

    ''' <summary>
    ''' Showing a form makes it the active form.
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return _Visible
        End Get
        Set(value As Boolean)
            CheckOpen()
            _Visible = value
            If value Then App.Forms.Activate(Me)
        End Set
    End Property

    ''' <summary>
    ''' This stub only counts nested Freeze calls, and Freeze(False) at zero does nothing. Nothing
    ''' is drawn here, whereas the SAP Business One client stops redrawing a frozen form until it is
    ''' unfrozen.
    ''' </summary>
    Public Sub Freeze(ByVal newVal As Boolean)
        If newVal Then
            _FreezeCount += 1
        ElseIf _FreezeCount > 0 Then
            _FreezeCount -= 1
        End If
    End Sub

    Public Sub [Select]()
        CheckOpen()
        App.Forms.Activate(Me)
    End Sub

    ''' <summary>
    ''' Update only checks here that the form is still open; the client redraws the form on Update.
    ''' </summary>
    Public Sub Update()
        CheckOpen()
    End Sub

    Public Sub Resize(ByVal lWidth As Integer, ByVal lHeight As Integer)
        CheckOpen()
        Width = lWidth
        Height = lHeight
    End Sub

    Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean)
        If EnableFlag Then _DisabledMenus.Remove(MenuUID) Else _DisabledMenus.Add(MenuUID)
    End Sub

    Friend Function MenuDisabled(pMenuUID As String) As Boolean
        Return _DisabledMenus.Contains(pMenuUID)
    End Function

    ''' <summary>
    ''' Raises et_FORM_CLOSE: a handler cancelling the before pass keeps the form open.
    ''' </summary>
    Public Sub Close()
        ' This stub raises only et_FORM_CLOSE, once before and once after. The client also sends
        ' et_FORM_UNLOAD when a form goes away, and this stub never raises it.
        CheckOpen()
        If Not App.RaiseItemEvent(Me, "", BoEventTypes.et_FORM_CLOSE, True) Then Exit Sub
        _Closed = True
        _Visible = False
        App.Forms.RemoveForm(Me)
        App.RaiseItemEvent(Me, "", BoEventTypes.et_FORM_CLOSE, False)
    End Sub

    Friend ReadOnly Property IsClosed As Boolean
        Get
            Return _Closed
        End Get
    End Property

    Private Sub CheckOpen()
        If _Closed Then Throw New Exception("Form - Formulaire invalide [" & UniqueID & "]")
    End Sub

    ''' <summary>
    ''' The form and its items as form XML (update action).
    ''' </summary>
    Public Function GetAsXML() As String
        ' Only the form's own attributes and each item's position, size, visibility and enabled
        ' state are written. There are no datasources, no specific parts and no menus, whereas the
        ' client's GetAsXML gives the full form description.
        CheckOpen()
        Dim oDoc As New XmlDocument
        oDoc.LoadXml("<Application><forms><action type=""update""><form/></action></forms></Application>")
        Dim oForm As XmlElement = oDoc.SelectSingleNode("/Application/forms/action/form")
        oForm.SetAttribute("uid", UniqueID)
        oForm.SetAttribute("FormType", TypeEx)
        oForm.SetAttribute("title", Title)
        oForm.SetAttribute("left", Left.ToString)
        oForm.SetAttribute("top", Top.ToString)
        oForm.SetAttribute("width", Width.ToString)
        oForm.SetAttribute("height", Height.ToString)
        oForm.SetAttribute("client_width", ClientWidth.ToString)
        oForm.SetAttribute("client_height", ClientHeight.ToString)
        oForm.SetAttribute("BorderStyle", CInt(BorderStyle).ToString)
        oForm.SetAttribute("visible", If(Visible, "1", "0"))
        oForm.SetAttribute("mode", CInt(Mode).ToString)
        Dim oItems As XmlElement = oForm.AppendChild(oDoc.CreateElement("items")).AppendChild(oDoc.CreateElement("action"))
        oItems.SetAttribute("type", "add")
        For Each oItem As Item In Items
            Dim oNode As XmlElement = oItems.AppendChild(oDoc.CreateElement("item"))
            oNode.SetAttribute("uid", oItem.UniqueID)
            oNode.SetAttribute("type", CInt(oItem.Type).ToString)
            oNode.SetAttribute("left", oItem.Left.ToString)
            oNode.SetAttribute("top", oItem.Top.ToString)
            oNode.SetAttribute("width", oItem.Width.ToString)
            oNode.SetAttribute("height", oItem.Height.ToString)
            oNode.SetAttribute("visible", If(oItem.Visible, "1", "0"))
            oNode.SetAttribute("enabled", If(oItem.Enabled, "1", "0"))
        Next
        Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & oDoc.DocumentElement.OuterXml
    End Function
End Class

Public Class FormSettings
    Inherits UiObject

    Public Property Enabled As Boolean
    Public Property MatrixUID As String = ""
End Class

Public Class FormDataSources
    Inherits UiObject

    Public ReadOnly Property UserDataSources As New UserDataSources
    Public ReadOnly Property DBDataSources As New DBDataSources
    Public ReadOnly Property DataTables As DataTables

    Friend Sub New(pForm As Form)
        DataTables = New DataTables(pForm)
    End Sub
End Class

''' <summary>
''' The form XML of the batches given to LoadBatchActions: /Application/forms/action of type "add"
''' (new forms) or "update" (forms already open), each holding form elements with their
''' datasources, items (with their specific part, data binding and valid values), Settings and
''' Menus.
''' </summary>
Friend Module FormXml

    Friend Sub Load(pApp As Application, pXml As String)
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(pXml)
        For Each oAction As XmlElement In oDoc.SelectNodes("/Application/forms/action")
            For Each oNode As XmlElement In oAction.SelectNodes("form")
                Select Case oAction.GetAttribute("type")
                    Case "add"
                        Dim oForm As New Form(pApp, oNode.GetAttribute("uid"), oNode.GetAttribute("FormType"), CType(Int(oNode, "BorderStyle", 0), BoFormBorderStyle))
                        pApp.Forms.AddForm(oForm)
                        Apply(oForm, oNode)
                        If Not oNode.HasAttribute("visible") Then oForm.Visible = True
                    Case "update"
                        Apply(pApp.Forms.Item(oNode.GetAttribute("uid")), oNode)
                    Case Else
                        Throw New Exception("Action de lot inconnue : " & oAction.GetAttribute("type"))
                End Select
            Next
        Next
    End Sub

    Private Function Int(pNode As XmlElement, pName As String, pDefault As Integer) As Integer
        Dim sValue As String = pNode.GetAttribute(pName)
        If sValue = "" Then Return pDefault
        Return CInt(Val(sValue))
    End Function

    Private Function Bool(pNode As XmlElement, pName As String, pDefault As Boolean) As Boolean
        Dim sValue As String = pNode.GetAttribute(pName)
        If sValue = "" Then Return pDefault
        Return sValue = "1" OrElse sValue.ToLower = "true"
    End Function

    Private Sub Apply(pForm As Form, pNode As XmlElement)
        If pNode.HasAttribute("title") Then pForm.Title = pNode.GetAttribute("title")
        pForm.Left = Int(pNode, "left", pForm.Left)
        pForm.Top = Int(pNode, "top", pForm.Top)
        pForm.Width = Int(pNode, "width", pForm.Width)
        pForm.Height = Int(pNode, "height", pForm.Height)
        pForm.ClientWidth = Int(pNode, "client_width", pForm.ClientWidth)
        pForm.ClientHeight = Int(pNode, "client_height", pForm.ClientHeight)
        pForm.AutoManaged = Bool(pNode, "AutoManaged", pForm.AutoManaged)
        If pNode.HasAttribute("mode") Then pForm.Mode = CType(Int(pNode, "mode", 1), BoFormMode)

        For Each oSource As XmlElement In pNode.SelectNodes("datasources/dbdatasources/action[@type='add']/datasource")
            pForm.DataSources.DBDataSources.Add(oSource.GetAttribute("tablename"))
        Next
        For Each oSource As XmlElement In pNode.SelectNodes("datasources/userdatasources/action[@type='add']/datasource")
            pForm.DataSources.UserDataSources.Add(oSource.GetAttribute("uid"), CType(Int(oSource, "type", BoDataType.dt_SHORT_TEXT), BoDataType))
        Next
        For Each oTable As XmlElement In pNode.SelectNodes("datasources/DataTables/DataTable")
            Dim oDataTable As DataTable = pForm.DataSources.DataTables.Add(oTable.GetAttribute("Uid"))
            For Each oColumn As XmlElement In oTable.SelectNodes("Columns/Column")
                oDataTable.Columns.Add(oColumn.GetAttribute("Uid"), CType(Int(oColumn, "Type", BoFieldsType.ft_AlphaNumeric), BoFieldsType), Int(oColumn, "MaxLength", 0))
            Next
            Dim oQuery As XmlNode = oTable.SelectSingleNode("Query")
            If oQuery IsNot Nothing AndAlso oQuery.InnerText.Trim <> "" Then oDataTable.ExecuteQuery(oQuery.InnerText)
        Next

        For Each oAction As XmlElement In pNode.SelectNodes("items/action")
            For Each oItemNode As XmlElement In oAction.SelectNodes("item")
                Dim oItem As Item
                If oAction.GetAttribute("type") = "add" Then
                    oItem = pForm.Items.Add(oItemNode.GetAttribute("uid"), CType(Int(oItemNode, "type", BoFormItemTypes.it_EDIT), BoFormItemTypes))
                Else
                    oItem = pForm.Items.Item(oItemNode.GetAttribute("uid"))
                End If
                ApplyItem(pForm, oItem, oItemNode)
            Next
        Next

        Dim oSettings As XmlElement = pNode.SelectSingleNode("Settings")
        If oSettings IsNot Nothing Then
            pForm.Settings.Enabled = Bool(oSettings, "Enabled", pForm.Settings.Enabled)
            If oSettings.HasAttribute("MatrixUID") Then pForm.Settings.MatrixUID = oSettings.GetAttribute("MatrixUID")
        End If
        For Each oMenu As XmlElement In pNode.SelectNodes("Menus/action/Menu")
            pForm.EnableMenu(oMenu.GetAttribute("uid"), CType(oMenu.ParentNode, XmlElement).GetAttribute("type") = "enable")
        Next

        If pNode.HasAttribute("visible") Then pForm.Visible = Bool(pNode, "visible", True)
    End Sub

    Private Sub ApplyItem(pForm As Form, pItem As Item, pNode As XmlElement)
        pItem.Left = Int(pNode, "left", pItem.Left)
        pItem.Top = Int(pNode, "top", pItem.Top)
        pItem.Width = Int(pNode, "width", pItem.Width)
        pItem.Height = Int(pNode, "height", pItem.Height)
        pItem.Visible = Bool(pNode, "visible", pItem.Visible)
        pItem.Enabled = Bool(pNode, "enabled", pItem.Enabled)
        pItem.DisplayDesc = Bool(pNode, "disp_desc", pItem.DisplayDesc)

        ' From the specific element this stub reads only captions, the on and off values, the data
        ' binding, valid values and the grid's DataTable, CollapseLevel and SelectionMode. Any
        ' other attribute that the client would apply from form XML is ignored here.
        Dim oSpecific As XmlElement = pNode.SelectSingleNode("specific")
        If oSpecific Is Nothing Then Exit Sub
        Dim oTarget As Object = pItem.Specific
        If oSpecific.HasAttribute("caption") Then
            If TypeOf oTarget Is StaticText OrElse TypeOf oTarget Is Button OrElse TypeOf oTarget Is CheckBox OrElse TypeOf oTarget Is OptionBtn OrElse TypeOf oTarget Is ButtonCombo Then oTarget.Caption = oSpecific.GetAttribute("caption")
        End If
        For Each sName As String In {"val_on", "ValOn"}
            If oSpecific.HasAttribute(sName) AndAlso (TypeOf oTarget Is CheckBox OrElse TypeOf oTarget Is OptionBtn) Then oTarget.ValOn = oSpecific.GetAttribute(sName)
        Next
        For Each sName As String In {"val_off", "ValOff"}
            If oSpecific.HasAttribute(sName) AndAlso (TypeOf oTarget Is CheckBox OrElse TypeOf oTarget Is OptionBtn) Then oTarget.ValOff = oSpecific.GetAttribute(sName)
        Next
        Dim oBind As XmlElement = oSpecific.SelectSingleNode("databind")
        If oBind IsNot Nothing AndAlso Bool(oBind, "databound", False) Then oTarget.DataBind.SetBound(True, oBind.GetAttribute("table"), oBind.GetAttribute("alias"))
        For Each oValue As XmlElement In oSpecific.SelectNodes("ValidValues/action[@type='add']/ValidValue")
            oTarget.ValidValues.Add(oValue.GetAttribute("value"), oValue.GetAttribute("description"))
        Next
        If TypeOf oTarget Is Grid Then
            Dim oGrid As Grid = oTarget
            If oSpecific.GetAttribute("DataTable") <> "" Then oGrid.DataTable = pForm.DataSources.DataTables.Item(oSpecific.GetAttribute("DataTable"))
            oGrid.CollapseLevel = Int(oSpecific, "CollapseLevel", oGrid.CollapseLevel)
            oGrid.SelectionMode = CType(Int(oSpecific, "SelectionMode", oGrid.SelectionMode), BoMatrixSelect)
        End If
    End Sub
End Module
