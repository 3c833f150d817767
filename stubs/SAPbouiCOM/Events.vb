' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): event filters and the objects
' the client's events carry.

Public Class EventFilters
    Inherits UiObject

    Private ReadOnly _Filters As New List(Of EventFilter)

    Public ReadOnly Property Count As Integer
        Get
            Return _Filters.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As EventFilter
        Return _Filters(CInt(Index))
    End Function

    ''' <summary>
    ''' An event type is held once: adding it again returns its filter.
    ''' </summary>
    Public Function Add(ByVal EventType As BoEventTypes) As EventFilter
        For Each oFilter As EventFilter In _Filters
            If oFilter.EventType = EventType Then Return oFilter
        Next
        Dim oNew As New EventFilter(EventType)
        _Filters.Add(oNew)
        Return oNew
    End Function

    Friend Function Copy() As EventFilters
        Dim oCopy As New EventFilters
        For Each oFilter As EventFilter In _Filters
            Dim oNew As EventFilter = oCopy.Add(oFilter.EventType)
            For i As Integer = 0 To oFilter.Count - 1
                oNew.AddEx(oFilter.Item(i).StringValue)
            Next
        Next
        Return oCopy
    End Function
End Class

''' <summary>
''' The class behind EventFilters, as the interop names it.
''' </summary>
Public Class EventFiltersClass
    Inherits EventFilters
End Class

Public Class EventFilter
    Inherits UiObject

    Private ReadOnly _FormTypes As New List(Of FormType)

    Public ReadOnly Property EventType As BoEventTypes

    Friend Sub New(pEventType As BoEventTypes)
        EventType = pEventType
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _FormTypes.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As FormType
        Return _FormTypes(CInt(Index))
    End Function

    Public Function AddEx(ByVal FormType As String) As FormType
        Dim oNew As New FormType(FormType)
        _FormTypes.Add(oNew)
        Return oNew
    End Function
End Class

Public Class FormType
    Inherits UiObject

    Public ReadOnly Property StringValue As String

    Friend Sub New(pStringValue As String)
        StringValue = pStringValue
    End Sub
End Class

''' <summary>
''' This stub's ItemEvent carries only these few fields. The client's ItemEvent also has properties
''' such as ActionSuccess and CharPressed, which handlers can read there but which do not exist
''' here.
''' </summary>
Public Class ItemEvent
    Inherits UiObject

    Public ReadOnly Property FormTypeEx As String
    Public ReadOnly Property ItemUID As String
    Public ReadOnly Property ColUID As String
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property EventType As BoEventTypes
    Public ReadOnly Property BeforeAction As Boolean
    Public ReadOnly Property Modifiers As BoModifiersEnum

    Friend Sub New(pForm As Form, pItemUID As String, pEventType As BoEventTypes, pBeforeAction As Boolean, pRow As Integer, pColUID As String, pModifiers As BoModifiersEnum)
        FormTypeEx = pForm.TypeEx
        ItemUID = pItemUID
        EventType = pEventType
        BeforeAction = pBeforeAction
        Row = pRow
        ColUID = pColUID
        Modifiers = pModifiers
    End Sub
End Class

Public Class MenuEvent
    Inherits UiObject

    Public ReadOnly Property MenuUID As String
    Public ReadOnly Property BeforeAction As Boolean

    Friend Sub New(pMenuUID As String, pBeforeAction As Boolean)
        MenuUID = pMenuUID
        BeforeAction = pBeforeAction
    End Sub
End Class

Public Class BusinessObjectInfo
    Inherits UiObject

    Public ReadOnly Property FormUID As String
    Public ReadOnly Property FormTypeEx As String
    Public ReadOnly Property EventType As BoEventTypes
    Public ReadOnly Property BeforeAction As Boolean

    Friend Sub New(pForm As Form, pEventType As BoEventTypes, pBeforeAction As Boolean)
        FormUID = pForm.UniqueID
        FormTypeEx = pForm.TypeEx
        EventType = pEventType
        BeforeAction = pBeforeAction
    End Sub
End Class

Public Class ContextMenuInfo
    Inherits UiObject

    Public ReadOnly Property ItemUID As String
    Public ReadOnly Property BeforeAction As Boolean

    Friend Sub New(pItemUID As String, pBeforeAction As Boolean)
        ItemUID = pItemUID
        BeforeAction = pBeforeAction
    End Sub
End Class
