Option Explicit On

Imports SAPbobsCOM
Imports System.Text.RegularExpressions
Imports System.Drawing.SystemIcons
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports VB = Microsoft.VisualBasic
Imports Shell32
Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools

    ''' <summary>
    ''' Send back Serie label from SBO with 'Serie number' and (optional) 'DocType'
    ''' </summary>
    ''' <param name="pSerieNum">Serie number</param>
    ''' <param name="pObjectType">DocType</param>
    ''' <returns>Serie label as string</returns>
    ''' <remarks></remarks>
    ''' 
    Public Shared Function GetIntituleSerie(ByVal pSerieNum As Integer, Optional ByVal pObjectType As BoObjectTypes = -1) As String
        Dim strSQL As String

        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pObjectType = -1 Then
            strSQL = "SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""Series""=" & pSerieNum.ToString
        Else
            strSQL = "SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""ObjectCode""=" & CInt(pObjectType).ToString & " AND ""Series""=" & pSerieNum.ToString
        End If
        oRecordSet.DoQuery(strSQL)

        Dim strIntitule As String
        If oRecordSet.EoF Then
            strIntitule = "N/A"
        Else
            strIntitule = CStr(oRecordSet.Fields.Item("SeriesName").Value)
        End If

        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Return strIntitule

    End Function

    ''' <summary>
    ''' Send back UnitCode for a UnitDisplay from SBO recordset
    ''' </summary>
    ''' <param name="pStrUnite">UnitDisplay</param>
    ''' <returns>UnitCode from OWGT</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnitCode(ByVal pStrUnite As String, Optional ByVal pLike As Boolean = False) As Integer
        Dim strSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike Then
            strSQL = "SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply"" LIKE '" & StrClean(pStrUnite, False) & "'"
        Else
            strSQL = "SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply""='" & StrClean(pStrUnite, False) & "'"
        End If

        oRecordSet.DoQuery(strSQL)

        Dim intUnitCode As Integer
        If oRecordSet.EoF Then
            intUnitCode = -1
        Else
            intUnitCode = CInt(oRecordSet.Fields.Item("UnitCode").Value)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Return intUnitCode
    End Function

    ''' <summary>
    ''' Send back listnum from Intitulé
    ''' </summary>
    ''' <param name="pIntitule">Field ListName</param>
    ''' <param name="pLike">Compare with Like</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Shared Function GetListNum(ByVal pIntitule As String, Optional ByVal pLike As Boolean = False) As Integer
        Dim strSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike Then
            strSQL = "SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" LIKE '" & StrClean(pIntitule, False) & "'"
        Else
            strSQL = "SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" = '" & StrClean(pIntitule, False) & "'"
        End If

        oRecordSet.DoQuery(strSQL)

        Dim intListNum As Integer
        If Not oRecordSet.EoF Then
            intListNum = CInt(oRecordSet.Fields.Item(0).Value - 1) ' la table est en réerence 1 et le fonction de base SAP en index 0
        Else
            intListNum = -1
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Return intListNum
    End Function

    ''' <summary>
    ''' Returns item price for given cardcode
    ''' </summary>
    ''' <param name="pItemCode"></param>
    ''' <param name="pCardCode"></param>
    ''' <param name="pQte"></param>
    ''' <param name="pDateTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemPrice(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0, Optional ByVal pDateTransaction As Date = Nothing) As Object
        Dim oBob As SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim oBobRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim oRecordSet As Recordset = oBob.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)
        GetItemPrice = oRecordSet.Fields.Item(0).Value
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oBobRecordSet)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oBob)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Returns'Devise' for given Cardcode and Itemcode
    ''' </summary>
    ''' <param name="pItemCode"></param>
    ''' <param name="pCardCode"></param>
    ''' <param name="pQte"></param>
    ''' <param name="pDateTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItemDevise(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0, Optional ByVal pDateTransaction As Date = Nothing) As Object
        Dim oBob As SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim oBobRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim oRecordSet As Recordset = oBob.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)
        GetItemDevise = oRecordSet.Fields.Item(1).Value
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oBobRecordSet)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oBob)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Returns install location for a contract
    ''' </summary>
    ''' <param name="pContractID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInstallLocationContrat(ByVal pContractID As Integer) As String
        Dim strSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        strSQL = "SELECT ""instLction"" FROM ""CTR1"" INNER JOIN ""OINS"" ON OINS.""insID""=CTR1.""InsID"" WHERE ""CTR1"".""ContractID""=" & pContractID.ToString
        oRecordSet.DoQuery(strSQL)

        If oRecordSet.EoF Then
            GetInstallLocationContrat = ""
        Else
            GetInstallLocationContrat = CStr(oRecordSet.Fields.Item(0).Value)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Returns CardName from CardCode
    ''' </summary>
    ''' <param name="pCardCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCardName(ByVal pCardCode As String) As String
        Dim strSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        strSQL = "SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode""='" & StrClean(pCardCode, False) & "'"
        oRecordSet.DoQuery(strSQL)

        If oRecordSet.EoF Then
            GetCardName = ""
        Else
            GetCardName = CStr(oRecordSet.Fields.Item(0).Value)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Returns a value once a SELECT has been performed
    ''' ATTENTION : 
    ''' - When not a single row will be returned, it is advised to deihl another method to retrieve information.
    ''' - Returns a string whatsoever the returned Field from the SBO view is
    ''' </summary>
    ''' <param name="pRequestField">What Field you want to retrieve. As it appears in the Asked Table</param>
    ''' <param name="pTable">From which table should the field be taken</param>
    ''' <param name="pKeyField">Which Field you want to apply condition on</param>
    ''' <param name="pValueKey">What value you want to match in the condition</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelectFromWhere(ByVal pRequestField As String, ByVal pTable As String, ByVal pKeyField As String, ByVal pValueKey As String) As String
        Dim strSQL As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        strSQL = "SELECT " & pRequestField & " FROM " & pTable & " WHERE " & pKeyField & "=" & pValueKey

        oRecordSet.DoQuery(strSQL)

        If oRecordSet.EoF Then
            GetSelectFromWhere = ""
        Else
            GetSelectFromWhere = CStr(oRecordSet.Fields.Item(0).Value.ToString)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Returns value from asked view
    ''' </summary>
    ''' <param name="pReqSql">requested SELECT</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSelect(ByVal pReqSql As String) As String
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRecordSet.DoQuery(pReqSql)
            If oRecordSet.EoF Then
                GetSelect = ""
            Else
                GetSelect = CStr(oRecordSet.Fields.Item(0).Value.ToString)
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Catch ex As Exception
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Executes SQL statement (DB Manipulation)
    ''' </summary>
    ''' <param name="pReqSql">SQL query to execute. Either INSERT, UPDATE or DELETE statements</param>
    ''' <remarks></remarks>
    Public Shared Sub SQLExec(ByVal pReqSql As String)
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery(pReqSql)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Sub

    ''' <summary>
    ''' Converts strings from the DB (YYYYMMAA) to Date type.
    ''' </summary>
    ''' <param name="pStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DStr2Date(ByVal pStr As String) As Date
        If pStr.Length > 6 Then
            DStr2Date = New Date(CInt(pStr.Substring(0, 4)), CInt(pStr.Substring(4, 2)), CInt(pStr.Substring(6)))
        Else
            DStr2Date = Nothing
        End If
    End Function

    ''' <summary>
    ''' Converts STR to Time
    ''' </summary>
    ''' <param name="pStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TStr2Time(ByVal pStr As String) As Date
        Return CDate(pStr)
    End Function

    ''' <summary>
    ''' Convert Int (from NNTR / OWTR) to 24 format Str time
    ''' </summary>
    ''' <param name="pTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Int2StrTime(ByVal pTime As Integer) As String
        Return Format(pTime / 100, "0.00").Replace(".", ":").Replace(",", ":").Trim
    End Function

    ''' <summary>
    ''' Convert Date to Str for database
    ''' </summary>
    ''' <param name="pDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Date2Str(ByVal pDate As Date) As String
        Return Format(pDate, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' If pReplaceStar then replace * by % before performing %, _ and | control
    ''' --> added to securely use the char % in the string
    ''' </summary>
    ''' <param name="pStrRecherche"></param>
    ''' <param name="pAutoStrClean"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean, ByVal pAutoStartWith As Boolean) As String
        '       Should be able to strcleaned
        ' Should replace * by %
        Recherche2SQL = pStrRecherche.Replace("%", "[%]").Replace("_", "[_]").Replace("*", "%")
        If pAutoStartWith Then
            If Not Recherche2SQL.EndsWith("%") Then 'nb never %% 
                Recherche2SQL &= "%"
            End If
        Else
            If Recherche2SQL.StartsWith("%") Then
                If Not Recherche2SQL.EndsWith("%") Then 'nb never %% 
                    Recherche2SQL &= "%"
                End If
            End If
        End If
        If pAutoStrClean Then Recherche2SQL = StrClean(Recherche2SQL, False)
    End Function
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean) As String
        Return Recherche2SQL(pStrRecherche, pAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String) As String
        Return Recherche2SQL(pStrRecherche, Recherche2SQL_DefaultAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function


    ''' <summary>
    ''' Set columns with amount to be right justified.
    ''' </summary>
    ''' <param name="ZeGrid"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetRightJustifiedColumns(ByRef ZeGrid As SAPbouiCOM.Grid)
        Dim oDataColumn As SAPbouiCOM.DataColumn
        With ZeGrid.DataTable.Columns
            For intI2 As Integer = 0 To .Count - 1
                oDataColumn = .Item(intI2)
                If oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Float OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Quantity OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Measure OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Percent OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Price OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Rate OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Sum OrElse oDataColumn.Type = SAPbouiCOM.BoFieldsType.ft_Integer Then
                    ZeGrid.Columns.Item(intI2).RightJustified = True
                End If
            Next
        End With
    End Sub

    'AUTHORIZATION

    ''' <summary>
    ''' Add new Unique Authorization or Rename the name if RenameID is True
    ''' </summary>
    ''' <param name="PermKey"></param>
    ''' <param name="PermName"></param>
    ''' <param name="permType"></param>
    ''' <param name="ParentPermKey"></param>
    ''' <param name="FormType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' If CheckAuth("IXVINOR_ChargeMemberFees ", "QuickDi - Charge member", BoUPTOptions.bou_FullNone, "44983") <> 0 Then Throw New Exception("Erreur lors de la création de l'autorisation : " & SBOcomp.GetLastErrorDescription)
    ''' If CheckAuth("IXVINOR_ChargeMemberFees", "New Permission Name", BoUPTOptions.bou_FullNoneData,,, True) <> 0 Then Throw New Exception("Erreur lors du changement de nom de l'autorisation : " & SBOcomp.GetLastErrorDescription)
    ''' </example>
    Public Shared Function CheckAuth(ByVal PermKey As String, ByVal PermName As String, ByVal permType As BoUPTOptions, Optional ByVal ParentPermKey As String = Nothing, Optional ByVal FormType As String = Nothing, Optional RenamePermIfDiff As Boolean = False) As Integer
        Dim oUserPermTree As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(BoObjectTypes.oUserPermissionTree)
        If oUserPermTree.GetByKey(PermKey) = False Then
            oUserPermTree.PermissionID = PermKey
            oUserPermTree.Name = PermName
            If ParentPermKey IsNot Nothing Then oUserPermTree.ParentID = ParentPermKey
            If FormType IsNot Nothing Then oUserPermTree.UserPermissionForms.FormType = FormType
            oUserPermTree.Options = permType
            CheckAuth = oUserPermTree.Add
        ElseIf RenamePermIfDiff And oUserPermTree.Name <> PermName Then
            oUserPermTree.Name = PermName
            CheckAuth = oUserPermTree.Update
        Else
            CheckAuth = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserPermTree)
    End Function

    Public Shared Function RemoveAuth(ByVal PermKey As String) As Integer
        Dim oUserPermTree As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(BoObjectTypes.oUserPermissionTree)
        If oUserPermTree.GetByKey(PermKey) = True Then
            RemoveAuth = oUserPermTree.Remove
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserPermTree)
    End Function

    '
    '   PbI DEV: If two Queries with same name are added, it deletes the first and recreates the second at first execution by the user (no probs when reloaded though)
    '
    ''' <summary>
    ''' Create Query and associate it with Program Launch if Table launching is indicated
    ''' </summary>
    ''' <param name="CatName">Query Category where to put the Query</param>
    ''' <param name="QueryName">How will the Query be identified in SBO Front End</param>
    ''' <param name="Query">What SQL will the user query launch</param>
    ''' <param name="Form">Optional: Either Form ID, or if Table is indicated must start with "@"</param>
    ''' <param name="Item">Optional: Only if form is indicated</param>
    ''' <param name="Col">Optional: Only if form is indicated</param>
    ''' <param name="OnUpdatedItem">Optional: Optional: Only if form is indicated</param>
    ''' <param name="OverwriteQuery">Optional: If the query already exist, overwrite it or not</param>
    ''' <returns>0 if succeed</returns>
    ''' <remarks></remarks>
    ''' <example>Create a Query in the Query File and allow it to be executed when launching form "65279"
    ''' If CheckFormatedSearch("DI" & "->" & "FRS", "F_", "SELECT TOP 1 A.* FROM FRS1 A WHERE FRS1.DocEntry = [%0]", "65279", "Normal_Cd_Item", "4", "ItemName", True) <> 0 Then Throw New Exception("Création de la requete impossible : " & SBOcomp.GetLastErrorDescription)</example>
    ''' <example>Create a Query in the Query File and allow it to be executed when leaving a record in Table "IXVINOR_GPG"
    ''' If CheckFormatedSearch("QuickDI", "GP_CHARGE", "SELECT ""IXVINOR_GPG"".*,OCRD.""CardName"" FROM ""@IXVINOR_GPG"" INNER JOIN OCRD ON OCRD.""CardCode""=""@IXVINOR_GPG"".""U_CardCod"" WHERE ""@IXVINOR_GPG"".""U_OPA"" = [%0]", "@IXVINOR_GPG", "Name", "1", "Name", False) <> 0 Then Throw New Exception("Création de la requete impossible : " & SBOcomp.GetLastErrorDescription)</example>
    ''' <example>Create a Query in a Category created if it does not exist
    ''' Dim oQueryCategories As SAPbobsCOM.QueryCategories = SBOcomp.GetBusinessObject(BoObjectTypes.oQueryCategories)
    ''' oQueryCategories = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
    ''' oQueryCategories.Name = "QuickDI"
    ''' If oQueryCategories.Add <> 0 Then Throw New Exception("Création de la catégorie de requête impossible : " & SBOcomp.GetLastErrorDescription)
    ''' If CheckFormatedSearch("QuickDI", "FRS", "SELECT TOP 10 * FROM FRS1", "65279", "Normal_Cd_Item", "4", "ItemName", True) <> 0 Then Throw New Exception("Création de la requete impossible : " & SBOcomp.GetLastErrorDescription)</example>
    Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing, Optional ByVal OverwriteQuery As Boolean = False) As Integer
        Dim oRSTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRSTmp.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" & StrClean(CatName, False) & "'")
        Dim CatID As Long
        If oRSTmp.EoF Then
            Dim oQueryCategories As SAPbobsCOM.QueryCategories = SBOcomp.GetBusinessObject(BoObjectTypes.oQueryCategories)
            oQueryCategories.Name = CatName
            If oQueryCategories.Add <> 0 Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oQueryCategories)
                Return -1
            End If
            oRSTmp.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" & StrClean(CatName, False) & "'")
            If oRSTmp.EoF Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oQueryCategories)
                Return -1
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oQueryCategories)
        End If
        CatID = oRSTmp.Fields.Item("CategoryId").Value

        Dim oUserQueries As SAPbobsCOM.UserQueries = SBOcomp.GetBusinessObject(BoObjectTypes.oUserQueries)
        oRSTmp.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & CatID.ToString & " AND ""QName""='" & StrClean(QueryName, False) & "'")
        If oRSTmp.EoF = False Then
            If oUserQueries.GetByKey(oRSTmp.Fields.Item(0).Value, CatID) = False Then Throw New Exception("La requête '" & QueryName & "' existe bien dans la base mais son accès est impossible.")
        End If
        oUserQueries.Query = Query
        oUserQueries.QueryCategory = CatID
        oUserQueries.QueryDescription = QueryName
        Dim retval As Integer
        If oRSTmp.EoF = False Then
            If OverwriteQuery Then
                retval = oUserQueries.Update
            Else
                retval = 0
            End If
        Else
            retval = oUserQueries.Add
        End If
        If retval <> 0 Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserQueries)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
            Return -1
        End If
        oRSTmp.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & CatID.ToString & " AND ""QName""='" & StrClean(QueryName, False) & "'")
        If oRSTmp.EoF Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserQueries)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
            Return -1
        End If
        Dim UIDQuery As Integer = oRSTmp.Fields.Item("IntrnalKey").Value

        If Form IsNot Nothing And Item IsNot Nothing Then
            ' Link Query
            If Form.StartsWith("@") Then
                Dim oRSTable As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset) : oRSTable.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & StrClean(Form.Substring(1), False) & "'")
                If oRSTable.EoF Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTable)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserQueries)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
                    Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                End If
                Form = oRSTable.Fields.Item(0).Value
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTable)
                Col = Item : Item = "3"
            End If

            Dim oFrmtdSearch As SAPbobsCOM.FormattedSearches = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
            If Col <> "-1" Then
                oRSTmp.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" & StrClean(Form, False) & "' AND ""ItemID""='" & StrClean(Item, False) & "' AND ""ColID""='" & StrClean(Col, False) & "'")
            Else
                oRSTmp.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" & StrClean(Form, False) & "' AND ""ItemID""='" & StrClean(Item, False) & "'")
            End If
            If oRSTmp.EoF = False Then
                oFrmtdSearch.GetByKey(oRSTmp.Fields.Item("IndexID").Value)
            End If
            oFrmtdSearch.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
            oFrmtdSearch.FormID = Form
            oFrmtdSearch.ItemID = Item
            If Col <> "-1" Then oFrmtdSearch.ColumnID = Col
            oFrmtdSearch.QueryID = UIDQuery
            If OnUpdatedItem IsNot Nothing Then
                oFrmtdSearch.ByField = IIf(Col = "-1", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                oFrmtdSearch.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                oFrmtdSearch.FieldID = OnUpdatedItem
            End If

            If oRSTmp.EoF Then
                retval = oFrmtdSearch.Add
            ElseIf OverwriteQuery Then
                retval = oFrmtdSearch.Update
            Else
                retval = 0
            End If
            If retval <> 0 Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserQueries)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oFrmtdSearch)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
                Return -1
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oFrmtdSearch)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserQueries)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRSTmp)
        Return 0
    End Function

    ''' <summary>
    ''' Launch a Query via its menu name in SBO instead of manual execution. Front end must not be frozen.
    ''' </summary>
    ''' <param name="CatName">Name of the Query Category where the Query is located</param>
    ''' <param name="QueryName">Name of the Query as displayed in the SBO front end</param>
    ''' <remarks></remarks>
    Public Shared Sub ExecuteUserQuery(ByVal CatName As String, ByVal QueryName As String)
        Static menuUIDs As Collections.Hashtable = New Collections.Hashtable
        If menuUIDs.ContainsKey(CatName & "->" & QueryName) Then
            SBOapp.ActivateMenuItem(menuUIDs.Item(CatName & "->" & QueryName))
        Else
            With SBOapp.Menus.Item("53248").SubMenus
                For i As Integer = 0 To .Count - 1
                    Dim isThisSub As Boolean = False
                    Try
                        isThisSub = .Item(i).String.ToUpper = CatName.ToUpper
                    Catch ex As Exception
                        StatusBarSetText("Attention : La catégorie de requêtes utilisateur numéro " & (i + 1).ToString & " est inaccessible : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    End Try
                    If isThisSub Then
                        With .Item(i).SubMenus
                            For j As Integer = 0 To .Count - 1
                                If .Item(j).String.ToUpper = QueryName.ToUpper Then
                                    menuUIDs.Add(CatName & "->" & QueryName, .Item(j).UID)
                                    .Item(j).Activate()
                                    Exit Sub
                                End If
                            Next
                            Throw New Exception("Le menu n'existe pas")
                        End With
                    End If
                Next
            End With
            Throw New Exception("Le menu n'existe pas")
        End If
    End Sub

End Class
