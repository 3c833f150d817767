' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the client's menus.
' The stand-in client starts with the Modules menu (43520), where add-ons hang their menus, and the
' Data menu (1280) with the record commands forms use (find, add, browse, refresh), and the user
' queries menu (53248): one pop-up per query category of the company, one entry per saved query,
' read from the company (OQCN / OUQR) each time the menu is asked for. The client's freight
' definition menu (1560) raises its menu event like any SAP menu; the client's own freight window
' belongs to the host and is not rebuilt: the stand-in opens none.

Public Class Menus
    Inherits UiObject

    Private ReadOnly _App As Application
    Private ReadOnly _Items As New List(Of MenuItem)

    Friend Sub New(pApp As Application)
        _App = pApp
    End Sub

    Friend Shared Function StandardMenus(pApp As Application) As Menus
        Dim oMenus As New Menus(pApp)
        oMenus.Append("43520", "Modules", BoMenuType.mt_POPUP)
        oMenus.Append(UserQueriesUID, "Requêtes utilisateur", BoMenuType.mt_POPUP)
        Dim oData As Menus = oMenus.Append("1280", "Données", BoMenuType.mt_POPUP).SubMenus
        oData.Append("1281", "Rechercher", BoMenuType.mt_STRING)
        oData.Append("1282", "Créer", BoMenuType.mt_STRING)
        oData.Append("1290", "Premier enregistrement", BoMenuType.mt_STRING)
        oData.Append("1289", "Enregistrement précédent", BoMenuType.mt_STRING)
        oData.Append("1288", "Enregistrement suivant", BoMenuType.mt_STRING)
        oData.Append("1291", "Dernier enregistrement", BoMenuType.mt_STRING)
        oData.Append("1304", "Actualiser", BoMenuType.mt_STRING)
        oMenus.Append("1560", "Frais additionnels - Définition", BoMenuType.mt_STRING)
        Return oMenus
    End Function

    Friend Const UserQueriesUID As String = "53248"

    ''' <summary>
    ''' Fills the user queries menu: category pop-ups "UQC" + CategoryId, query entries "UQ" +
    ''' IntrnalKey (Application.ActivateMenuItem shows their result).
    ''' </summary>
    Private Sub LoadUserQueries()
        _Items.Clear()
        Dim oRS As SAPbobsCOM.Recordset = CType(_App.Company.GetDICompany(), SAPbobsCOM.Company).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT C.""CategoryId"", C.""CatName"", COALESCE(Q.""IntrnalKey"", 0), Q.""QName"" FROM ""OQCN"" C LEFT JOIN ""OUQR"" Q ON Q.""QCategory"" = C.""CategoryId"" ORDER BY C.""CatName"", Q.""QName""")
        Dim oCategory As Menus = Nothing
        Do While Not oRS.EoF
            If Not Exists("UQC" & oRS.Fields.Item(0).Value.ToString) Then oCategory = Append("UQC" & oRS.Fields.Item(0).Value.ToString, CStr(oRS.Fields.Item(1).Value), BoMenuType.mt_POPUP).SubMenus
            If CInt(oRS.Fields.Item(2).Value) <> 0 Then oCategory.Append("UQ" & oRS.Fields.Item(2).Value.ToString, CStr(oRS.Fields.Item(3).Value), BoMenuType.mt_STRING)
            oRS.MoveNext()
        Loop
    End Sub

    Private Function Append(pUID As String, pString As String, pType As BoMenuType) As MenuItem
        Dim oItem As New MenuItem(_App, pUID, pString, pType)
        _Items.Add(oItem)
        Return oItem
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return _Items.Count
        End Get
    End Property

    ''' <summary>
    ''' By position in this menu, or by UID anywhere below it.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As MenuItem
        If TypeOf Index Is String Then
            Dim oItem As MenuItem = Find(CStr(Index))
            If oItem Is Nothing Then Throw New Exception("Menu - Introuvable [" & CStr(Index) & "]")
            If oItem.UID = UserQueriesUID Then oItem.SubMenus.LoadUserQueries()
            Return oItem
        End If
        Return _Items(CInt(Index))
    End Function

    Public Function Exists(ByVal UID As String) As Boolean
        Return Find(UID) IsNot Nothing
    End Function

    Friend Function Find(pUID As String) As MenuItem
        For Each oItem As MenuItem In _Items
            If oItem.UID = pUID Then Return oItem
            If oItem.SubMenus IsNot Nothing Then
                Dim oFound As MenuItem = oItem.SubMenus.Find(pUID)
                If oFound IsNot Nothing Then Return oFound
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Position is 1-based; any other value puts the item last.
    ''' </summary>
    Public Function AddEx(ByVal CreationPackage As MenuCreationParams) As MenuItem
        If _App.Menus.Exists(CreationPackage.UniqueID) Then Throw New Exception("Menu - Existe déjà [" & CreationPackage.UniqueID & "]")
        Dim oItem As New MenuItem(_App, CreationPackage.UniqueID, CreationPackage.String, CreationPackage.Type)
        If CreationPackage.Position >= 1 AndAlso CreationPackage.Position <= _Items.Count Then
            _Items.Insert(CreationPackage.Position - 1, oItem)
        Else
            _Items.Add(oItem)
        End If
        Return oItem
    End Function

    Public Sub RemoveEx(ByVal UID As String)
        If Not Remove(UID) Then Throw New Exception("Menu - Introuvable [" & UID & "]")
    End Sub

    Private Function Remove(pUID As String) As Boolean
        For Each oItem As MenuItem In _Items
            If oItem.UID = pUID Then
                _Items.Remove(oItem)
                Return True
            End If
            If oItem.SubMenus IsNot Nothing AndAlso oItem.SubMenus.Remove(pUID) Then Return True
        Next
        Return False
    End Function
End Class

Public Class MenuItem
    Inherits UiObject

    Private ReadOnly _App As Application

    Public ReadOnly Property UID As String
    Public Property [String] As String
    ''' <summary>
    ''' Only pop-up menus have sub-menus.
    ''' </summary>
    Public ReadOnly Property SubMenus As Menus
    Public Property Enabled As Boolean = True

    Friend Sub New(pApp As Application, pUID As String, pString As String, pType As BoMenuType)
        _App = pApp
        UID = pUID
        [String] = pString
        If pType = BoMenuType.mt_POPUP Then SubMenus = New Menus(pApp)
    End Sub

    Public Sub Activate()
        _App.ActivateMenuItem(UID)
    End Sub
End Class

Public Class MenuCreationParams
    Inherits UiObject

    Public Property UniqueID As String = ""
    Public Property [String] As String = ""
    Public Property Type As BoMenuType = BoMenuType.mt_STRING
    Public Property Position As Integer = -1
    Public Property Image As String = ""
End Class
