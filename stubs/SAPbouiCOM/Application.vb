' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the Application of the running
' client, its status bar, message box, desktop, event filters and the events it raises.
'
' Events reach the add-on as the client raises them: Item.Click raises et_CLICK then, on buttons,
' check boxes and option buttons, et_ITEM_PRESSED (before and after passes); Form.Close raises
' et_FORM_CLOSE; ActivateMenuItem raises MenuEvent. A test or a run gets the one Application with
' New SboGuiApi (Connect, GetApplication) and may also raise any item event with SendItemEvent,
' and a form data event with SendFormDataEvent.
' MessageBox keeps its last text in LastMessageBoxText and answers its default button; the status
' bar keeps its last text (StatusBar.LastText).

Public Class Application
    Inherits UiObject

    Shared Sub New()
        ADODB.ComRelease.Install()
    End Sub

    Friend Shared Current As Application

    Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As Global.SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As Global.SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As Global.SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Event RightClickEvent(ByRef eventInfo As Global.SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)

    Public ReadOnly Property Company As New Company
    Public ReadOnly Property Forms As Forms
    Public ReadOnly Property Menus As Menus
    Public ReadOnly Property StatusBar As New StatusBar
    Public ReadOnly Property Desktop As New Desktop

    Public LastMessageBoxText As String = ""

    Private _Filters As EventFilters = Nothing
    Private _LastBatchResults As String = ""
    Private _MetadataAutoRefresh As Boolean = True

    Friend Sub New()
        Forms = New Forms(Me)
        Forms.OpenMainMenu()
        Menus = Global.SAPbouiCOM.Menus.StandardMenus(Me)
    End Sub

    Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
        LastMessageBoxText = Text
        Return DefaultBtn
    End Function

    Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal IsError As Boolean = True)
        StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Success))
    End Sub

    ''' <summary>
    ''' Setting it back to True makes the client take the new metadata in: as when the user agrees
    ''' to close every window, all forms but the main menu are closed.
    ''' </summary>
    Public Property MetadataAutoRefresh As Boolean
        Get
            Return _MetadataAutoRefresh
        End Get
        Set(value As Boolean)
            _MetadataAutoRefresh = value
            If value Then Forms.CloseAll()
        End Set
    End Property

    Public Function CreateObject(ByVal Type As BoCreatableObjectType) As Object
        Select Case Type
            Case BoCreatableObjectType.cot_MenuCreationParams
                Return New MenuCreationParams
            Case Else
                Throw New Exception("Type d'objet non créable : " & Type.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Runs the form actions of a batch (see FormXml). An error stops the batch, is kept in
    ''' GetLastBatchResults and is raised.
    ''' </summary>
    Public Sub LoadBatchActions(ByRef XmlStr As String)
        Try
            FormXml.Load(Me, XmlStr)
            _LastBatchResults = "<result><errors/></result>"
        Catch ex As Exception
            _LastBatchResults = "<result><errors><error code=""-1"" descr=""" & Security.SecurityElement.Escape(ex.Message) & """/></errors></result>"
            Throw
        End Try
    End Sub

    Public Function GetLastBatchResults() As String
        Return _LastBatchResults
    End Function

    ''' <summary>
    ''' Without a filter set, the client sends every event of every form: one et_ALL_EVENTS filter
    ''' on "ALL_FORMS". The filters given are copied, so changes count only once set again.
    ''' </summary>
    Public Function GetFilter() As EventFilters
        If _Filters Is Nothing Then
            Dim oDefault As New EventFilters
            oDefault.Add(BoEventTypes.et_ALL_EVENTS).AddEx("ALL_FORMS")
            Return oDefault
        End If
        Return _Filters.Copy()
    End Function

    Public Sub SetFilter(Optional ByVal Filter As EventFilters = Nothing)
        _Filters = If(Filter Is Nothing, Nothing, Filter.Copy())
    End Sub

    Public Sub ActivateMenuItem(ByVal MenuUID As String)
        Dim oMenu As MenuItem = Menus.Find(MenuUID)
        If oMenu Is Nothing Then Throw New Exception("Menu - Introuvable [" & MenuUID & "]")
        Dim oForm As Form = Forms.ActiveFormOrNothing
        If Not oMenu.Enabled OrElse (oForm IsNot Nothing AndAlso oForm.MenuDisabled(MenuUID)) Then Throw New Exception("Menu - Inactif [" & MenuUID & "]")
        Dim bBubble As Boolean = True
        Dim oEvent As New Global.SAPbouiCOM.MenuEvent(MenuUID, True)
        RaiseEvent MenuEvent(oEvent, bBubble)
        If Not bBubble Then Exit Sub
        If MenuUID.StartsWith("UQ") AndAlso IsNumeric(MenuUID.Substring(2)) Then ShowUserQuery(CInt(MenuUID.Substring(2)))
        If oForm IsNot Nothing Then
            Select Case MenuUID
                Case "1281" : oForm.Mode = BoFormMode.fm_FIND_MODE
                Case "1282" : oForm.Mode = BoFormMode.fm_ADD_MODE
            End Select
        End If
        oEvent = New Global.SAPbouiCOM.MenuEvent(MenuUID, False)
        RaiseEvent MenuEvent(oEvent, bBubble)
    End Sub

    ''' <summary>
    ''' A user query run from its menu: a window titled with its name shows its rows in a grid.
    ''' </summary>
    Private Sub ShowUserQuery(ByVal pKey As Integer)
        Dim oRS As SAPbobsCOM.Recordset = CType(Company.GetDICompany(), SAPbobsCOM.Company).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT ""QName"", ""QString"" FROM ""OUQR"" WHERE ""IntrnalKey"" = " & pKey.ToString)
        Dim oForm As Form = Forms.Add("UQ" & pKey.ToString & "_" & Forms.Count.ToString)
        oForm.Title = CStr(oRS.Fields.Item(0).Value)
        Dim oGrid As Grid = CType(oForm.Items.Add("grid", BoFormItemTypes.it_GRID).Specific, Grid)
        oGrid.DataTable = oForm.DataSources.DataTables.Add("dt")
        oGrid.DataTable.ExecuteQuery(CStr(oRS.Fields.Item(1).Value))
        oForm.Visible = True
    End Sub

    ''' <summary>
    ''' Raises the before pass of an item event, then the after pass unless a handler cancelled it.
    ''' Returns False when cancelled.
    ''' </summary>
    Public Function SendItemEvent(ByVal FormUID As String, ByVal ItemUID As String, ByVal EventType As BoEventTypes, Optional ByVal Row As Integer = -1, Optional ByVal ColUID As String = "", Optional ByVal Modifiers As BoModifiersEnum = BoModifiersEnum.mt_None) As Boolean
        Dim oForm As Form = Forms.Item(FormUID)
        If Not RaiseItemEvent(oForm, ItemUID, EventType, True, Row, ColUID, Modifiers) Then Return False
        RaiseItemEvent(oForm, ItemUID, EventType, False, Row, ColUID, Modifiers)
        Return True
    End Function

    ''' <summary>
    ''' Raises a form data event (et_FORM_DATA_LOAD...) of a form's record: the before pass, then
    ''' the after pass unless a handler cancelled it. Returns False when cancelled.
    ''' </summary>
    Public Function SendFormDataEvent(ByVal FormUID As String, ByVal EventType As BoEventTypes) As Boolean
        Dim oForm As Form = Forms.Item(FormUID)
        If Not Wanted(EventType, oForm.TypeEx) Then Return True
        Dim bBubble As Boolean = True
        Dim oInfo As New BusinessObjectInfo(oForm, EventType, True)
        RaiseEvent FormDataEvent(oInfo, bBubble)
        If Not bBubble Then Return False
        oInfo = New BusinessObjectInfo(oForm, EventType, False)
        RaiseEvent FormDataEvent(oInfo, bBubble)
        Return True
    End Function

    Friend Function RaiseItemEvent(ByVal pForm As Form, ByVal pItemUID As String, ByVal pEventType As BoEventTypes, ByVal pBeforeAction As Boolean, Optional ByVal pRow As Integer = -1, Optional ByVal pColUID As String = "", Optional ByVal pModifiers As BoModifiersEnum = BoModifiersEnum.mt_None) As Boolean
        Dim bBubble As Boolean = True
        If Not Wanted(pEventType, pForm.TypeEx) Then Return True
        Dim oEvent As New Global.SAPbouiCOM.ItemEvent(pForm, pItemUID, pEventType, pBeforeAction, pRow, pColUID, pModifiers)
        RaiseEvent ItemEvent(pForm.UniqueID, oEvent, bBubble)
        Return bBubble OrElse Not pBeforeAction
    End Function

    Friend Function RaiseRightClickEvent(ByVal pForm As Form, ByVal pItemUID As String, ByVal pBeforeAction As Boolean) As Boolean
        Dim bBubble As Boolean = True
        Dim oEvent As New ContextMenuInfo(pItemUID, pBeforeAction)
        RaiseEvent RightClickEvent(oEvent, bBubble)
        Return bBubble OrElse Not pBeforeAction
    End Function

    Private Function Wanted(ByVal pEventType As BoEventTypes, ByVal pFormType As String) As Boolean
        If _Filters Is Nothing Then Return True
        For i As Integer = 0 To _Filters.Count - 1
            Dim oFilter As EventFilter = _Filters.Item(i)
            If oFilter.EventType = pEventType OrElse oFilter.EventType = BoEventTypes.et_ALL_EVENTS Then
                If oFilter.Count = 0 Then Return True
                For j As Integer = 0 To oFilter.Count - 1
                    If oFilter.Item(j).StringValue = pFormType OrElse oFilter.Item(j).StringValue = "ALL_FORMS" Then Return True
                Next
            End If
        Next
        Return False
    End Function
End Class

Public Class StatusBar
    Inherits UiObject

    Public LastText As String = ""

    Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        LastText = Text
    End Sub

    Public Function CreateProgressBar(ByVal Text As String, ByVal Maximum As Integer, ByVal Stoppable As Boolean) As ProgressBar
        LastText = Text
        Return New ProgressBar(Me, Text, Maximum)
    End Function
End Class

''' <summary>
''' A progress bar shown in the status bar until stopped.
''' </summary>
Public Class ProgressBar
    Inherits UiObject

    Private ReadOnly _StatusBar As StatusBar
    Private _Value As Integer

    Public Property Text As String
    Public Property Maximum As Integer

    Friend Sub New(pStatusBar As StatusBar, pText As String, pMaximum As Integer)
        _StatusBar = pStatusBar
        Text = pText
        Maximum = pMaximum
    End Sub

    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            _Value = value
            _StatusBar.LastText = Text & " (" & _Value.ToString & "/" & Maximum.ToString & ")"
        End Set
    End Property

    Public Sub [Stop]()
        _StatusBar.LastText = ""
    End Sub
End Class

''' <summary>
''' The client's main window: its size is the screen the stand-in client runs on.
''' </summary>
Public Class Desktop
    Inherits UiObject

    Public Property Title As String = "SAP Business One"
    Public ReadOnly Property Width As Integer = 1280
    Public ReadOnly Property Height As Integer = 1024
End Class
