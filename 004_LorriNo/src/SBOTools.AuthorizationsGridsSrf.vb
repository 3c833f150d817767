' Shared helpers for an SAP Business One add-on: they check and create user permissions tied to
' user-defined tables, look up those tables' form IDs, reload forms, handle grid row selection,
' convert recordsets and grids to ADO.NET DataTables, strip attributes from SRF form XML and
' remove read-only properties from DI API object XML. The permission helpers look up the table
' number in OUTB and build the key "IXVINOR_UDT" plus that number, so HasAuthOnUDT only finds a
' permission that CheckAuth has already added. The methods release the recordsets they create with
' Marshal.ReleaseComObject once they have read them. XMLRemoveReadOnly reports failure through
' LastErrorNum, LastErrorString and LastErrorSource instead of throwing.
Imports System.Windows.Forms
Imports System.Math
Imports IXVINOR_ClassLib
Imports System.Runtime.InteropServices

Partial Public Class SBOTools

    ''' <summary>
    ''' Returns -1 when the table is not in OUTB, 0 when the permission already exists, and
    ''' otherwise the result of Add. The permission ID is always "IXVINOR_UDT" followed by TblNum.
    ''' </summary>
    Public Shared Function CheckAuth(ByVal TableName As String, ByVal ParentPermKey As String) As Integer ' recoit Tabelname du gestionnaire

        Dim lrs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Single quotes in the table name are doubled so that the name stays inside the SQL string
        ' literal.
        lrs.DoQuery("Select * from ""OUTB"" where ""TableName""='" & Replace(TableName, "'", "''") & "'")
        If Not lrs.EoF Then
            Dim lPerm As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree) '214
            ' A permission that already exists is left unchanged and the function returns 0.
            If Not lPerm.GetByKey("IXVINOR_UDT" & lrs.Fields.Item("TblNum").Value.ToString) Then
                lPerm.PermissionID = "IXVINOR_UDT" & lrs.Fields.Item("TblNum").Value.ToString
                lPerm.Name = "Table " & TableName
                lPerm.ParentID = ParentPermKey
                ' The form type is "11" plus TblNum padded to three digits, so TblNum 5 gives
                ' "11005". For numbers below 1000 this matches the 11000+TblNum that
                ' GetUserTableFormID computes.
                lPerm.UserPermissionForms.FormType = "11" & lrs.Fields.Item("TblNum").Value.ToString.PadLeft(3, "0"c)
                lPerm.Options = SAPbobsCOM.BoUPTOptions.bou_FullNone
                ' The recordset is released before Add because every value it supplied has already
                ' been copied into lPerm.
                Marshal.ReleaseComObject(lrs)
                Return lPerm.Add

            End If
            Marshal.ReleaseComObject(lrs)
            Return 0
        Else
            Marshal.ReleaseComObject(lrs)
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Reads the current user's permission on PermKey and returns it as the BoPermission
    ''' valid-value string rather than as the numeric enum.
    ''' </summary>
    Public Shared Function HasAuth(ByVal PermKey As String) As String

        'Retour O, Y ou N

        Dim lcomp As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        ' The first field of the returned recordset holds the numeric permission level for the
        ' user.
        Dim rs As SAPbobsCOM.Recordset = lcomp.GetSystemPermission(SBOcomp.UserName, PermKey)
        HasAuth = lcomp.ConvertEnumValueToValidValue("BoPermission", CInt(rs.Fields.Item(0).Value))
        Marshal.ReleaseComObject(rs)

    End Function

    Public Shared Function GetAuth(ByVal PermKey As String) As SAPbobsCOM.BoPermission

        Dim lcomp As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim rs As SAPbobsCOM.Recordset = lcomp.GetSystemPermission(SBOcomp.UserName, PermKey)
        ' Returns the raw numeric level cast to BoPermission, unlike HasAuth, which converts it to
        ' a string.
        GetAuth = CInt(rs.Fields.Item(0).Value)
        Marshal.ReleaseComObject(rs)

    End Function

    Public Shared Function HasAuthOnUDT(ByVal TableName As String) As String

        'Retour O, Y ou N

        Dim lrs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        lrs.DoQuery("Select * from ""OUTB"" where ""TableName""='" & Replace(TableName, "'", "''") & "'")
        If Not lrs.EoF Then

            Dim lcomp As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            ' The key is built the same way as in CheckAuth, so both methods address the same
            ' permission.
            Dim lPermRs As SAPbobsCOM.Recordset = lcomp.GetSystemPermission(SBOcomp.UserName, "IXVINOR_UDT" & lrs.Fields.Item("TblNum").Value.ToString)
            Marshal.ReleaseComObject(lrs)
            ' Reassigning lrs lets the single release below free the permission recordset when the
            ' table is found, and the OUTB recordset when it is not.
            lrs = lPermRs
            HasAuthOnUDT = lcomp.ConvertEnumValueToValidValue("BoPermission", CInt(lrs.Fields.Item(0).Value))
        Else
            ' A table that is not listed in OUTB is reported as "N" without any permission lookup.
            HasAuthOnUDT = "N"
        End If

        Marshal.ReleaseComObject(lrs)

    End Function

    Public Shared Function GetUserTableFormID(pUserTable As String) As String
        Dim TableName As String = pUserTable
        ' A leading @ is stripped, so "@MYTBL" and "MYTBL" query the same OUTB row.
        If TableName.StartsWith("@") Then
            TableName = TableName.Substring(1)
        End If
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The form ID is computed in SQL as 11000 plus TblNum. For example, TblNum 7 yields
        ' "11007".
        rs.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & Objets.StrClean(TableName, False) & "'")
        If rs.EoF = True Then
            ' The recordset is released before throwing so that an unknown table does not leave
            ' the COM object alive.
            Marshal.ReleaseComObject(rs)
            Throw New Exception("Table utilisateur '" & pUserTable & "' inexistante")
        Else
            Dim FormID As String = CStr(rs.Fields.Item(0).Value)
            Marshal.ReleaseComObject(rs)
            Return FormID
        End If
    End Function

    ''' <summary>
    ''' This runs only in OK or view mode: it re-runs a find on the key item's current value so that
    ''' the form shows the stored record again. In any other mode it does nothing.
    ''' </summary>
    Public Sub ReLoadForm(ByVal pformUID As String, Optional ItemKey As String = "8")

        If SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or
            SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then

            ' The key text is captured before the switch to find mode so that it can be written
            ' back into the find-mode field.
            Dim lEntry As String = SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String
            SBOforms.Item(pformUID).Select()
            SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String = lEntry
            ' In find mode, clicking item "1" (the form's standard OK/Find button) executes the
            ' search.
            SBOforms.Item(pformUID).Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

        End If

    End Sub

    Public Shared Sub SelectGridRow(ByRef pGrid As SAPbouiCOM.Grid, pEvent As SAPbouiCOM.ItemEvent)

        ' Row -1 means the click landed on a column header. It clears any selection and stops
        ' there.
        If pEvent.Row = -1 Then
            If pGrid.Rows.SelectedRows.Count > 0 Then
                'désélectionner tout si un click est fait sur l'entête de col
                pGrid.Rows.SelectedRows.Clear()
            End If
            Exit Sub
        End If

        ' In single mode, clicking the selected row deselects it, and clicking any other row makes
        ' that row the only selection.
        If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single Then

            'si selection déjà faite
            If pGrid.Rows.IsSelected(pEvent.Row) Then
                'désélectionner tout
                pGrid.Rows.SelectedRows.Clear()
                Exit Sub
            Else
                pGrid.Rows.SelectedRows.Clear()
                pGrid.Rows.SelectedRows.Add(pEvent.Row)
            End If

        ElseIf pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then

            If pEvent.Row = -1 AndAlso pEvent.ColUID = "RowsHeader" Then 'clic sur l'entête de ligne
                pGrid.Rows.SelectedRows.AddRange(0, pGrid.Rows.Count)
                Exit Sub
            End If

            ' A click without modifiers clears the selection first, so the code below then adds
            ' only the clicked row.
            If pEvent.Modifiers = SAPbouiCOM.BoModifiersEnum.mt_None Then
                pGrid.Rows.SelectedRows.Clear()
            End If

            Dim mLastSelectedRow As Integer = -1
            If pGrid.Rows.SelectedRows.Count >= 1 Then
                ' The last row in selection order becomes the anchor for a range selection. It
                ' stays -1 when nothing is selected.
                mLastSelectedRow = pGrid.Rows.SelectedRows.Item(pGrid.Rows.SelectedRows.Count - 1, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
            End If

            ' With modifier 512, a range is added between the anchor and the clicked row. With any
            ' other modifier, the clicked row is toggled and the rest of the selection is kept.
            If pEvent.Modifiers <> 512 Then 'not CTRL
                If pGrid.Rows.IsSelected(pEvent.Row) Then
                    'si déjà sel => done, on le désél
                    pGrid.Rows.SelectedRows.Remove(pEvent.Row)
                Else
                    pGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            Else 'ctrl

                ' Without an anchor, a modifier-512 click selects nothing.
                If mLastSelectedRow <> -1 Then
                    If pEvent.Row < mLastSelectedRow Then
                        ' Ranges are inclusive at both ends. For example, anchor 3 and click 1
                        ' give AddRange(1, 3), which covers rows 1 to 3. Anchor 3 and click 7 give
                        ' AddRange(3, 5), which covers rows 3 to 7.
                        pGrid.Rows.SelectedRows.AddRange(pEvent.Row, 0 + 1 + mLastSelectedRow - pEvent.Row)
                    Else
                        pGrid.Rows.SelectedRows.AddRange(mLastSelectedRow, 0 + 1 + pEvent.Row - mLastSelectedRow)
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Selects or deselects a row. In auto mode it then applies the same state to every descendant,
    ''' recursing through each child of a non-leaf row.
    ''' </summary>
    Public Shared Sub SelectGridRow_Recurs(ByRef pGrid As SAPbouiCOM.Grid, pRow As Integer, pSelected As Boolean)

        ' Single mode clears the selection first, so only pRow can end up selected. The descent
        ' into children below happens only in auto mode.
        If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single Then
            pGrid.Rows.SelectedRows.Clear()
        End If

        If pSelected Then
            pGrid.Rows.SelectedRows.Add(pRow)
        Else
            If pGrid.Rows.IsSelected(pRow) Then
                pGrid.Rows.SelectedRows.Remove(pRow)
            End If
        End If

        If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then

            If Not pGrid.Rows.IsLeaf(pRow) Then

                ' The row is expanded first so that its child rows are present in Rows before the
                ' scan.
                If Not pGrid.Rows.IsExpanded(pRow) Then pGrid.Rows.Expand(pRow)

                ' Children are found by scanning from pRow onward and comparing GetParent with
                ' pRow.
                For i As Integer = pRow To pGrid.Rows.Count - 1
                    If pGrid.Rows.GetParent(i) = pRow Then
                        SelectGridRow_Recurs(pGrid, i, pSelected)
                    End If
                Next

            End If

        End If

    End Sub

#Region "Recordset/Datatable/Grid"

    ''' <summary>
    ''' Builds one DataColumn per recordset field, typed by the field type. Types that are not
    ''' listed keep the DataColumn default of String. Each record then becomes a DataRow.
    ''' </summary>
    Public Shared Function RecordsetToDatatable(pTb As SAPbobsCOM.Recordset) As DataTable
        Dim lDt As New DataTable
        Dim lColD As DataColumn
        Dim ln As Integer
        Dim lDr As DataRow

        Dim colns As SAPbobsCOM.Fields = pTb.Fields
        Dim col As SAPbobsCOM.Field

        For ln = 0 To colns.Count - 1
            col = colns.Item(ln)
            lColD = New DataColumn(col.Name)
            With col
                Select Case .Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                        lColD.DataType = GetType(String)
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        lColD.DataType = GetType(Double)
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        lColD.DataType = GetType(DateTime)
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        lColD.DataType = GetType(Double)
                End Select
            End With
            lDt.Columns.Add(lColD)
        Next

        ' Reading starts at the first record whatever the current position is, and it leaves the
        ' recordset at EoF.
        pTb.MoveFirst()
        While Not pTb.EoF
            lDr = lDt.NewRow
            For ln = 0 To colns.Count - 1
                col = colns.Item(ln)
                lDr.Item(col.Name) = col.Value
            Next
            lDt.Rows.Add(lDr)
            pTb.MoveNext()
        End While
        Return lDt
    End Function

    ''' <summary>
    ''' Copies the grid's underlying DataTable into an ADO.NET DataTable. Column types are mapped
    ''' from the grid field types, and cells are read with GetValue(column, row).
    ''' </summary>
    Public Shared Function GridToDataTable(ByRef pGrid As SAPbouiCOM.Grid) As DataTable
        Dim lDt As New DataTable
        Dim lDc As DataColumn
        Dim col As Integer
        Dim ln As Integer
        Dim lDr As DataRow
        Dim lGridDt As SAPbouiCOM.DataTable
        lGridDt = pGrid.DataTable

        For col = 0 To lGridDt.Columns.Count - 1
            lDc = New DataColumn(lGridDt.Columns.Item(col).Name)
            With lGridDt.Columns.Item(col)
                Select Case .Type
                    Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, SAPbouiCOM.BoFieldsType.ft_Text
                        lDc.DataType = GetType(String)
                    Case SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Quantity, SAPbouiCOM.BoFieldsType.ft_Percent, SAPbouiCOM.BoFieldsType.ft_Rate, SAPbouiCOM.BoFieldsType.ft_Price, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Measure
                        lDc.DataType = GetType(Double)
                    Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber
                        lDc.DataType = GetType(Integer)
                    Case SAPbouiCOM.BoFieldsType.ft_Date
                        lDc.DataType = GetType(DateTime)
                End Select
            End With
            lDt.Columns.Add(lDc)
        Next

        For ln = 0 To lGridDt.Rows.Count - 1
            lDr = lDt.NewRow
            For col = 0 To lGridDt.Columns.Count - 1
                lDr.Item(lGridDt.Columns.Item(col).Name) = lGridDt.GetValue(col, ln)
            Next
            lDt.Rows.Add(lDr)
        Next

        Return lDt

    End Function

#End Region

#Region "SRF"

    ''' <summary>
    ''' Modifies the given document in place and returns the same instance. It expects a form node
    ''' at /Application/forms/action/form and changes only the first one.
    ''' </summary>
    Public Shared Function CleanSRF(pXmlSRF As Xml.XmlDocument) As Xml.XmlDocument

        Dim xmlDoc As Xml.XmlDocument = pXmlSRF
        Dim nodeForm As Xml.XmlNode = xmlDoc.SelectSingleNode("/Application/forms/action/form")
        Dim xmlAttributes As Xml.XmlAttributeCollection = nodeForm.Attributes

        'enlever la propriété color, inadmise à la création
        xmlAttributes.RemoveNamedItem("color")

        ' Height and width are removed only when client_height and client_width are both present
        ' and non-empty.
        If xmlAttributes("client_height") IsNot Nothing AndAlso
            xmlAttributes("client_height").Value <> "" AndAlso
            xmlAttributes("client_width") IsNot Nothing AndAlso
            xmlAttributes("client_width").Value <> "" Then

            'enlever la pos des formz maximisées à la création
            xmlAttributes.RemoveNamedItem("height")
            xmlAttributes.RemoveNamedItem("width")

        End If

        xmlAttributes = Nothing

        Return xmlDoc

    End Function

    ''' <summary>
    ''' Loads the SRF file from disk, then passes it through CleanSRF.
    ''' </summary>
    Public Shared Function LoadAndCleanSRF(pfileName As String) As Xml.XmlDocument

        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.Load(pfileName)

        Return CleanSRF(xmlDoc)

    End Function

#End Region

    ''' <summary>
    ''' Delegates entirely to UserMetaDataDefinitionsManager.DoCheckInstall and returns its result.
    ''' </summary>
    Public Shared Function CheckInstall(pFichierO1UMD As String, Optional pAskUserConfirmation As Boolean = True, Optional pWaitForB1Notif As Boolean = True,
                                        Optional pUseB1ProgressBar As Boolean = True, Optional pUseB1StatusBar As Boolean = True,
                                        Optional pWinFormProgressBar As ProgressBar = Nothing, Optional pWinFormLabel As Label = Nothing) As Boolean

        Dim mUMDM As New SBOTools.DI.UserMetaDataDefinitionsManager
        Return mUMDM.DoCheckInstall(pFichierO1UMD,
                                    pAskUserConfirmation, pWaitForB1Notif, pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)

    End Function

    Public Shared Sub XMLRemoveReadOnly(ByRef pXMLDoc As Xml.XmlDocument,
                                         pTypeObjSBO As String,
                                         Optional pRacineXML As String = "/BOM/BO",
                                         Optional ByRef exclusions As ArrayList = Nothing)

        'Enlvève les propriétés en lecteure seule d'un objet type SAPbobsCOM pour l'écriture en XML

        Try

            ' Rows are selected at root/type/row, for example "/BOM/BO/Items/row" for type
            ' "Items".
            Dim lRacineTypeObj As String = pRacineXML & "/" & pTypeObjSBO & "/row"
            Dim pInter As Reflection.PropertyInfo
            ' The type is resolved from the Interop.SAPbobsCOM assembly without throwing and
            ' ignoring case. If it is not found, the GetInterface call fails and the outer Catch
            ' sets LastErrorNum to -1.
            Dim lType As System.Type = _
            System.Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)

            Dim lTypeInter As System.Type = _
            lType.GetInterface("I" & pTypeObjSBO)

            For Each pInter In lTypeInter.GetProperties

                ' SAPbobsCOM property types that start with neither "SAPbobsCOM.Bo" nor end with
                ' "Enum" are treated as sub-objects. The method recurses with that type name as
                ' the XML element under the same root.
                If pInter.PropertyType.ToString.StartsWith("SAPbobsCOM") _
                AndAlso Not pInter.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") _
                AndAlso Not pInter.PropertyType.ToString.EndsWith("Enum") Then
                    'pour les classes Sous-objet
                    'Le récursif est maîtrisé puisque l'imbrication finit toujours par pointer vers un type énuméré (les sous-ss objets sont des valeurs non string)
                    XMLRemoveReadOnly(pXMLDoc, pInter.PropertyType.ToString.Substring("SAPbobsCOM.".Length), pRacineXML, exclusions)
                    ' A failure in a sub-object stops the whole cleanup and keeps the error that
                    ' the recursion set.
                    If LastErrorNum <> 0 Then Exit Sub
                    Continue For

                ElseIf Not pInter.CanWrite _
                OrElse (Not exclusions Is Nothing _
                        AndAlso exclusions.Contains(pInter.Name)) Then

                    ' Errors while removing one property are swallowed, so the remaining
                    ' properties are still processed.
                    Try
                        For Each lRow As Xml.XmlNode In pXMLDoc.SelectNodes(lRacineTypeObj)
                            Dim lNode As Xml.XmlNode = lRow.SelectSingleNode(pInter.Name)
                            If lNode IsNot Nothing Then
                                lRow.RemoveChild(lNode)
                            End If
                        Next

                    Catch ex As Exception

                    End Try

                End If

            Next

            ' LastErrorNum is reset to 0 only when every property has been processed.
            LastErrorNum = 0

        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors du nettoyage du XML pour l'objet " & pTypeObjSBO & " cherché à la racine " & pRacineXML & " : " & ex.Message
            LastErrorSource = ex.StackTrace
        End Try

    End Sub

End Class
