' Helpers for SAP Business One forms: the Grid class fills combo box columns from SQL queries,
' follows collapsed tree rows down to their leaves, and saves and restores column widths as a
' comma-separated string. The DataTable class wraps one form data table and refills it by
' assembling serialized XML, either from an ADO query result or from another data table, with
' SpecificColFormat forcing chosen column types. ExecuteQuery picks the route and CopyFrom does
' the conversion. UserQueries looks up user queries in OUQR and records or reads their formatted
' search assignments in CSHS through the DI API. Recordsets and other DI objects taken from the
' shared company connection are released with ReleaseComObject once used.
Imports System.Runtime.InteropServices ' Pour les DLL externes
Imports System.Text.RegularExpressions ' Pour utiliser RegEx

Imports System.Web
Imports System.Xml
Imports IXVINOR_ClassLib

Partial Public Class SBOTools

    Partial Public Class UI
        Partial Public Class Grid

            ''' Charge des valeurs de ListVal à partir d'une requete dans un champ SAPbouiCOM.ComboBoxColumn
            ''' <param name="pCB">Champs SAPbouiCOM.ComboBoxColumn          à initialiser</param>
            ''' <param name="pReqSql">Requete permettant de renseigner la listval</param>
            ''' <param name="pAppend">True  : ajoute des valeurs à ListVal
            ''' False : Supprime les valeurs de ListVal avant d'ajouter les valeurs de la requete</param>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBoxColumn, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)
                Dim oRs As SAPbobsCOM.Recordset
                oRs = CType(SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                Dim BHasDescr As Boolean = False
                oRs.DoQuery(pReqSql)
                ' A query that returns one column uses each value as its own description. With two
                ' or more columns, the second column gives the description and any further columns
                ' are ignored. For example, SELECT Code, Name adds each Code shown as Name, while
                ' SELECT Code adds each Code as both value and description.
                BHasDescr = oRs.Fields.Count > 1
                ' Clearing comes after DoQuery, so the old values are only dropped once the query
                ' has been run.
                If Not pAppend Then SBOTools.ClearComboBoxColumn(pCB)
                Dim iVal As String
                Dim iDescr As String
                While Not oRs.EoF
                    iVal = oRs.Fields.Item(0).Value
                    If BHasDescr Then iDescr = oRs.Fields.Item(1).Value Else iDescr = oRs.Fields.Item(0).Value
                    pCB.ValidValues.Add(iVal, iDescr)
                    oRs.MoveNext()
                End While
                ' Released only after the loop, since every field value is read from the live
                ' recordset.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            End Sub

            ''' <summary>
            ''' Fills the combo column with the valid values defined for one user-defined field,
            ''' identified by its table and its alias. It reads the field definitions in CUFD joined
            ''' to their value list in UFD1 through LoadValidValuesByInLine, and passes pAppend on
            ''' unchanged.
            ''' </summary>
            Public Shared Sub LoadUDFValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBoxColumn, ByVal pTableID As String, ByVal pZUName As String, Optional ByVal pAppend As Boolean = False)
                ' Both identifiers go through Objets.StrClean before being placed inside the
                ' quoted SQL literals. Because two columns are selected, each FldValue is shown
                ' with its Descr.
                LoadValidValuesByInLine(pCB, "SELECT T2.""FldValue"" ,T2.""Descr"" FROM CUFD T1 LEFT JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" WHERE T1.""TableID""='" & IXVINOR_ClassLib.Objets.StrClean(pTableID) & "' AND T1.""AliasID""='" & IXVINOR_ClassLib.Objets.StrClean(pZUName) & "'", pAppend)
            End Sub

            ' récupère le nombre de level caché d'un row
            Public Shared Function GetRowCollapseLevel(ByRef pGrid As SAPbouiCOM.Grid, Optional ByVal pRow As Integer = -1) As Integer
                ' Counts the non-leaf rows running down from the start row to the first leaf, then
                ' subtracts that count from the grid's CollapseLevel. Example: with CollapseLevel
                ' 3, where the start row and the row after it are group rows and the third row is
                ' a leaf, 2 is counted and 1 is returned. Starting on a leaf returns 3.
                Try
                    Dim RowNbC As Integer = 0 ' nombre de row Caché
                    If pRow = -1 Then ' recupére la premiére ligne sélectionnée
                        ' With no row given and nothing selected, the result is -1, so callers
                        ' must treat -1 as no selection rather than as a level.
                        If pGrid.Rows.SelectedRows.Count = 0 Then
                            Return -1
                        Else
                            ' When several rows are selected, the first one in selection order is
                            ' used, not the lowest index.
                            Dim iRow As Integer = pGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)
                            ' If no leaf follows, every row down to the last one is counted.
                            For i As Integer = iRow To pGrid.Rows.Count - 1
                                If pGrid.Rows.IsLeaf(i) Then
                                    Exit For
                                Else
                                    RowNbC = RowNbC + 1
                                End If
                            Next
                            Return pGrid.CollapseLevel - RowNbC
                        End If
                    Else
                        ' Same count as the selected-row branch, starting from the row passed in.
                        For i As Integer = pRow To pGrid.Rows.Count - 1
                            If pGrid.Rows.IsLeaf(i) Then
                                Exit For
                            Else
                                RowNbC = RowNbC + 1
                            End If
                        Next
                        Return pGrid.CollapseLevel - RowNbC
                    End If
                Catch ex As Exception
                    ' Failures are rethrown as a new Exception whose message is prefixed with the
                    ' method path; the original exception object is not attached.
                    Throw New Exception("SBOTools.UI.Grid.GetRowCollapseLevel : " & ex.Message)
                End Try
            End Function

            ''' <summary>
            ''' Scans forward from iGridRow and returns the index of the first leaf row, which is
            ''' iGridRow itself when that row is already a leaf.
            ''' </summary>
            Public Shared Function GetLeafOfRow(ByRef pGrid As SAPbouiCOM.Grid, ByVal iGridRow As Integer) As Integer
                Try
                    For i As Integer = iGridRow To pGrid.Rows.Count - 1
                        If pGrid.Rows.IsLeaf(i) Then Return i
                    Next
                    ' Returned when no leaf exists from iGridRow down to the last row.
                    Return 0
                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.GetLeafOfRow : " & ex.Message)
                End Try
            End Function

            ''' <summary>
            ''' Sets the same Editable flag on every column of the grid, in index order.
            ''' </summary>
            Public Shared Sub EditableAllColumns(ByRef pGrid As SAPbouiCOM.Grid, pVal As Boolean)
                Try
                    For i = 0 To pGrid.Columns.Count() - 1
                        pGrid.Columns.Item(i).Editable = pVal
                    Next
                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.EnabledAllColumns : " & ex.Message)
                End Try
            End Sub

            ''' <summary>
            ''' Joins the column widths in index order with commas and no trailing separator. A grid
            ''' with widths 80, 120 and 60 gives "80,120,60", and a grid without columns gives an
            ''' empty string. SetColumnsSize reads this format back.
            ''' </summary>
            Public Shared Function GetColumnsSizes(pGrid As SAPbouiCOM.Grid) As String
                Dim pSizes As String = ""
                Dim ColCount As Integer = pGrid.Columns.Count

                ' Every column except the last gets a trailing comma; the last width is appended
                ' alone below, and the ColCount check skips that step when there are no columns.
                For i = 0 To ColCount - 2
                    pSizes = pSizes & pGrid.Columns.Item(i).Width.ToString & ","
                Next
                If ColCount > 0 Then
                    pSizes = pSizes & pGrid.Columns.Item(ColCount - 1).Width.ToString
                End If

                Return pSizes
            End Function

            Public Shared Sub SetColumnsSize(pGrid As SAPbouiCOM.Grid, pSizes As String)
                ' Entries are applied by position, the first to column 0, and each text entry is
                ' converted to the integer Width on assignment. The string is expected to come
                ' from GetColumnsSizes on a grid with the same column order.
                Dim ts As String() = pSizes.Split(",")
                For i = 0 To ts.Length - 1
                    pGrid.Columns.Item(i).Width = ts(i)
                Next
            End Sub

        End Class


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''                  SAPbouiCOM.DataTable for SBO 2007<             ''''''''''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Class DataTable
            ''' <summary>
            ''' The SAPbouiCOM data table that every method of this wrapper reads from or rewrites;
            ''' both constructors set it.
            ''' </summary>
            Private datatable As SAPbouiCOM.DataTable
            ''' <summary>
            ''' Maps a column name to a forced field type. Names listed here override the type that
            ''' CopyFrom would otherwise take from the source. The default instance compares names
            ''' case-sensitively.
            ''' </summary>
            Private _SpecificColFormat As New Dictionary(Of String, SAPbouiCOM.BoFieldsType)

            ''' <summary>
            ''' Wraps an existing data table object; the wrapper keeps the reference and refills
            ''' that same table.
            ''' </summary>
            Public Sub New(ByRef pDataTable As SAPbouiCOM.DataTable)
                datatable = pDataTable
            End Sub

            ''' <summary>
            ''' Finds the form by UID through SBOforms, then the data table by UID within that
            ''' form's DataSources.
            ''' </summary>
            Public Sub New(ByVal pformUID As String, ByVal pDataTableUID As String)
                datatable = CType(SBOforms.Item(pformUID).DataSources.DataTables, SAPbouiCOM.DataTables).Item(pDataTableUID)
            End Sub

            ''' <summary>
            ''' The setter replaces the whole dictionary, so forced types must be in place before
            ''' ExecuteQuery or CopyFrom runs.
            ''' </summary>
            Public Property SpecificColFormat() As Dictionary(Of String, SAPbouiCOM.BoFieldsType)
                Get
                    Return _SpecificColFormat
                End Get
                Set(ByVal value As Dictionary(Of String, SAPbouiCOM.BoFieldsType))
                    _SpecificColFormat = value
                End Set
            End Property

#Region "Public Sub"

            Public Sub ExecuteQuery(ByVal pQuery As String, Optional ByVal pADOCN As ADODB.Connection = Nothing)
                Using oDI As New SBOTools.DI.BusinessObjectManager()
                    Dim ChronoMGSQL As New clsChrono(True, True)
                    ' Without an ADO connection, the query runs on the data table itself. With
                    ' one, the result is read into a System.Data.DataTable and converted. Either
                    ' way, the wrapped table ends up holding the query result.
                    If pADOCN Is Nothing Then
                        datatable.ExecuteQuery(pQuery)
                        ' When forced types exist, the freshly filled table is copied onto itself.
                        ' CopyFrom serializes it before loading, so its rows are re-read under the
                        ' types from SpecificColFormat. With no forced types, this round trip is
                        ' skipped.
                        If SpecificColFormat.Count <> 0 Then
                            CopyFrom(datatable)
                        End If
                    Else
                        ' The ADO path always goes through CopyFrom, which infers each column's
                        ' type from its .NET type unless SpecificColFormat names the column.
                        Dim pADOrs As System.Data.DataTable = ADOTools.QueryToDataTable(pQuery, pADOCN)
                        CopyFrom(pADOrs)
                    End If
                End Using
            End Sub

            ''' <summary>
            ''' Builds the serialized XML of a data table, first the column definitions and then one
            ''' Row of Cells per source row, and loads it into the wrapped table, replacing its
            ''' columns and rows.
            ''' </summary>
            Public Sub CopyFrom(pSrc As System.Data.DataTable)
                Dim MGXML As New System.Text.StringBuilder
                ' The header declares UTF-16, the encoding of the .NET string the XML is held in.
                ' The DataTable element carries the target table's own UniqueID, not anything from
                ' the source.
                MGXML.Append(Chr(60) & "?xml version=""1.0"" encoding=""UTF-16"" ?" & Chr(62))
                MGXML.Append(Chr(60) & "DataTable Uid=""" & datatable.UniqueID & """" & Chr(62))

                MGXML.Append(Chr(60) & "Columns" & Chr(62))
                ' Filled in column order here and read back by name for every cell below, so each
                ' source column gets exactly one entry and each cell is encoded to match its
                ' column's type.
                Dim ListOfColFormat As New Dictionary(Of String, SAPbouiCOM.BoFieldsType)

                With pSrc
                    For i As Integer = 0 To .Columns.Count - 1
                        Dim col As System.Data.DataColumn = .Columns(i)
                        ' Columns named in SpecificColFormat skip type inference.
                        If Not SpecificColFormat.ContainsKey(col.ColumnName) Then
                            Dim cDataType As String = col.DataType.ToString
                            ' Inference compares the full .NET type name of the column. A Decimal
                            ' column becomes ft_Float. A String column with the default MaxLength
                            ' of -1 becomes ft_Text, while one limited to 50 characters becomes
                            ' ft_AlphaNumeric with MaxLength 50.
                            Select Case cDataType
                                Case GetType(Date).ToString
                                    ListOfColFormat.Add(col.ColumnName, SAPbouiCOM.BoFieldsType.ft_Date)
                                    MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SAPbouiCOM.BoFieldsType.ft_Date, Integer).ToString & """ MaxLength=""0""/>")

                                Case GetType(Decimal).ToString,
                                     GetType(Double).ToString,
                                     GetType(Single).ToString

                                    ListOfColFormat.Add(col.ColumnName, SAPbouiCOM.BoFieldsType.ft_Float)
                                    MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SAPbouiCOM.BoFieldsType.ft_Float, Integer).ToString & """ MaxLength=""0""/>")
                                Case GetType(Int32).ToString,
                                     GetType(Int16).ToString,
                                     GetType(Int32).ToString,
                                     GetType(Int64).ToString,
                                     GetType(UInt16).ToString,
                                     GetType(UInt32).ToString,
                                     GetType(UInt32).ToString,
                                     GetType(UInt32).ToString

                                    ListOfColFormat.Add(col.ColumnName, SAPbouiCOM.BoFieldsType.ft_Integer)
                                    MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SAPbouiCOM.BoFieldsType.ft_Integer, Integer).ToString & """ MaxLength=""0""/>")
                                Case Else
                                    ' Text with no known limit, or a limit above 254, is declared
                                    ' as ft_Text with MaxLength 0. Only limits from 0 to 254 keep
                                    ' their length, as ft_AlphaNumeric.
                                    If (col.MaxLength < 0 OrElse col.MaxLength > 254) Then
                                        ListOfColFormat.Add(col.ColumnName, SAPbouiCOM.BoFieldsType.ft_Text)
                                        MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SAPbouiCOM.BoFieldsType.ft_Text, Integer).ToString & """ MaxLength=""0""/>")
                                    Else
                                        ListOfColFormat.Add(col.ColumnName, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric)
                                        MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, Integer).ToString & """ MaxLength=""" & col.MaxLength.ToString & """/>")
                                    End If
                            End Select
                        Else
                            ListOfColFormat.Add(col.ColumnName, SpecificColFormat(col.ColumnName))
                            ' A forced type gets MaxLength 254 when it is ft_AlphaNumeric and 0
                            ' for every other type, whatever the source column's own length.
                            MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(col.ColumnName) & """ Type=""" & CType(SpecificColFormat(col.ColumnName), Integer).ToString & """ MaxLength=""" & IIf(SpecificColFormat(col.ColumnName) = SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, "254", "0") & """/>")
                        End If
                        col = Nothing
                    Next
                    MGXML.Append(Chr(60) & "/Columns" & Chr(62) & Chr(60) & "Rows" & Chr(62))


                    For Each pRow As System.Data.DataRow In .Rows
                        MGXML.Append(Chr(60) & "Row" & Chr(62) & Chr(60) & "Cells" & Chr(62))
                        For colCount As Integer = 0 To .Columns.Count - 1
                            Dim colName As String = .Columns(colCount).ColumnName
                            ' Cells are read by column index, while their encoding is looked up by
                            ' column name in ListOfColFormat.
                            Dim Val = pRow.Item(colCount)
                            If Val IsNot DBNull.Value Then
                                ' Non-null values are written in the text form each type expects:
                                ' dates as yyyyMMdd, decimal types with six decimals through xVal,
                                ' Format and ValClean, integers through CLng and ValClean, and
                                ' anything else as escaped text.
                                Select Case ListOfColFormat.Item(colName)
                                    Case SAPbouiCOM.BoFieldsType.ft_Date ' une date
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & Format(CDate(Val), "yyyyMMdd") & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case SAPbouiCOM.BoFieldsType.ft_Float,
                                         SAPbouiCOM.BoFieldsType.ft_Measure,
                                         SAPbouiCOM.BoFieldsType.ft_Percent,
                                         SAPbouiCOM.BoFieldsType.ft_Price,
                                         SAPbouiCOM.BoFieldsType.ft_Quantity,
                                         SAPbouiCOM.BoFieldsType.ft_Rate,
                                         SAPbouiCOM.BoFieldsType.ft_Sum

                                        ' A value of 12.5 is formatted with the pattern 0.000000
                                        ' to six decimal places, as 12.500000 where the culture
                                        ' uses a period, before ValClean is applied. This branch
                                        ' also serves every decimal field type that a
                                        ' SpecificColFormat entry may force.
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & ValClean(Format(xVal(Val), "0.000000")) & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber
                                        ' Values are converted with CLng, so Int64 and UInt32
                                        ' values above 2147483647 are written whole.
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & ValClean(CLng(Val)) & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case Else
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & StrCleanXML(Val) & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                End Select
                            Else
                                ' Null cells still get a Cell element with a placeholder that
                                ' suits the column type, so every row carries one cell per column.
                                Select Case ListOfColFormat.Item(colName)
                                    Case SAPbouiCOM.BoFieldsType.ft_Date ' une date
                                        ' Null dates get the fixed eight-digit value written here
                                        ' instead of an empty cell.
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & "18991231" & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case SAPbouiCOM.BoFieldsType.ft_Float,
                                         SAPbouiCOM.BoFieldsType.ft_Measure,
                                         SAPbouiCOM.BoFieldsType.ft_Percent,
                                         SAPbouiCOM.BoFieldsType.ft_Price,
                                         SAPbouiCOM.BoFieldsType.ft_Quantity,
                                         SAPbouiCOM.BoFieldsType.ft_Rate,
                                         SAPbouiCOM.BoFieldsType.ft_Sum

                                        ' Null decimal-type cells become 0.000000 and null integer
                                        ' cells become 0, so nulls in numeric columns read back as
                                        ' zero.
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & "0.000000" & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & "0" & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                    Case Else
                                        ' Null cells of text or any other type get an empty Value
                                        ' element.
                                        MGXML.Append(Chr(60) & "Cell" & Chr(62) & Chr(60) & "ColumnUid" & Chr(62) & StrCleanXML(colName) & Chr(60) & "/ColumnUid" & Chr(62) & Chr(60) & "Value" & Chr(62) & Chr(60) & "/Value" & Chr(62) & Chr(60) & "/Cell" & Chr(62))
                                End Select
                            End If
                        Next
                        MGXML.Append(Chr(60) & "/Cells" & Chr(62) & Chr(60) & "/Row" & Chr(62))
                    Next
                    MGXML.Append(Chr(60) & "/Rows" & Chr(62) & Chr(60) & "/DataTable" & Chr(62))
                    ' Every "&apos;" in the built text, in column names as in cell values, becomes
                    ' a plain apostrophe before the load.
                    datatable.LoadSerializedXML(0, MGXML.ToString.Replace("&apos;", "'"))
                End With
            End Sub

            ''' <summary>
            ''' Copies another data table into the wrapped one: the source is serialized and parsed,
            ''' and its Columns and Rows blocks are spliced under the target's UniqueID. Because
            ''' serialization happens before anything is loaded, the source may be the wrapped table
            ''' itself, which is how ExecuteQuery reapplies SpecificColFormat.
            ''' </summary>
            Public Sub CopyFrom(ByVal pSrc As SAPbouiCOM.DataTable)
                Dim MGXML As New System.Text.StringBuilder
                MGXML.Append(Chr(60) & "?xml version=""1.0"" encoding=""UTF-16"" ?" & Chr(62))
                MGXML.Append(Chr(60) & "DataTable Uid=""" & datatable.UniqueID & """" & Chr(62))
                Dim XmlSrc As New System.Xml.XmlDocument()
                ' StrCleanInnerXML is applied to the serialized text before parsing. The
                ' XmlDocument is used only to pick out the Columns and Rows blocks.
                XmlSrc.InnerXml = StrCleanInnerXML(pSrc.SerializeAsXML(SAPbouiCOM.BoDataTableXmlSelect.dxs_All))

                ' Without forced types, the column definitions are copied verbatim, keeping the
                ' source types and lengths.
                If SpecificColFormat.Count = 0 Then
                    'Set Columns type definitions
                    MGXML.Append(Chr(60) & "Columns" & Chr(62))
                    MGXML.Append(XmlSrc.SelectSingleNode("//DataTable/Columns").InnerXml)
                    MGXML.Append(Chr(60) & "/Columns" & Chr(62) & Chr(60) & "Rows" & Chr(62))
                Else
                    'Set Columns Type
                    MGXML.Append(Chr(60) & "Columns" & Chr(62))
                    ' With forced types, each column definition is rewritten. A listed name
                    ' changes only its Type; MaxLength always stays the source column's own.
                    For i As Integer = 0 To pSrc.Columns.Count - 1
                        Dim ccol As SAPbouiCOM.DataColumn = pSrc.Columns.Item(i)
                        If Not SpecificColFormat.ContainsKey(ccol.Name) Then
                            MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(ccol.Name) & """ Type=""" & CType(ccol.Type, Integer).ToString & """ MaxLength=""" & ccol.MaxLength.ToString & """/>")
                        Else
                            MGXML.Append(Chr(60) & "Column Uid=""" & StrCleanXML(ccol.Name) & """ Type=""" & CType(SpecificColFormat.Item(ccol.Name), Integer).ToString & """ MaxLength=""" & ccol.MaxLength.ToString & """/>")
                        End If
                        ccol = Nothing
                    Next
                    MGXML.Append(Chr(60) & "/Columns" & Chr(62) & Chr(60) & "Rows" & Chr(62))
                End If

                'Set Rows
                MGXML.Append(XmlSrc.SelectSingleNode("//DataTable/Rows").InnerXml)

                ' Rows are carried over as unchanged serialized cell text, so a retyped column
                ' reads the same cell text under its new type.
                MGXML.Append(Chr(60) & "/Rows" & Chr(62) & Chr(60) & "/DataTable" & Chr(62))
                ' Loading replaces the target's columns and rows, with the same &apos; replacement
                ' as in the other CopyFrom.
                datatable.LoadSerializedXML(0, MGXML.ToString.Replace("&apos;", "'"))

            End Sub

#End Region

        End Class
        ''' <summary>
        ''' Groups formatted search helpers, which identify a field by form ID, item ID and column
        ''' ID, with "-1" as the default column ID throughout.
        ''' </summary>
        Public Class UserQueries

#Region "Public Shared Function"

            ''' <summary>
            ''' Forwards every argument unchanged to SBOTools.CheckFormatedSearch and returns its
            ''' result.
            ''' </summary>
            Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional OnUpdatedItem As String = Nothing, Optional OverwriteQuery As Boolean = False) As Integer
                Return SBOTools.CheckFormatedSearch(CatName, QueryName, Query, Form, Item, Col, OnUpdatedItem, OverwriteQuery)
            End Function

            ''' <summary>
            ''' Binds an existing user query, found by name, as the formatted search of one form
            ''' field. It creates the assignment, or updates the one already stored for the same
            ''' form, item and column. Returns -1 when the query name is unknown or the add or
            ''' update fails, and 0 otherwise. That includes the case where Form or Item is Nothing,
            ''' when only the query lookup is done.
            ''' </summary>
            Public Shared Function AssignFormatedSearch(ByVal QueryName As String, ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1", Optional OnUpdatedItem As String = Nothing) As Integer
                Dim oRS As SAPbobsCOM.Recordset
                oRS = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                oRS.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QName""='" & IXVINOR_ClassLib.Objets.StrClean(QueryName) & "'")

                If oRS.EoF Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
                    Return -1
                End If

                ' The query's internal key becomes oFS.QueryID below.
                Dim IntrnalKey As Integer = oRS.Fields.Item("IntrnalKey").Value

                If Form IsNot Nothing And Item IsNot Nothing Then
                    ' A form name starting with @ names a user table. Its form ID becomes 11000
                    ' plus the table's TblNum from OUTB, so TblNum 5 gives "11005". The field name
                    ' given as Item then becomes the column ID, and the item ID is set to "3".
                    If Form.StartsWith("@") Then
                        Dim ors2 As SAPbobsCOM.Recordset
                        ors2 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                        ors2.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & IXVINOR_ClassLib.Objets.StrClean(Form.Substring(1)) & "'")
                        ' An unknown table raises an exception rather than returning -1.
                        If ors2.EoF Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(ors2)
                            Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                        End If
                        Form = ors2.Fields.Item(0).Value
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(ors2)
                        Col = Item
                        Item = "3"
                    End If

                    Dim oFS As SAPbobsCOM.FormattedSearches
                    oFS = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches), SAPbobsCOM.FormattedSearches)

                    ' oRS is reused for the existing-assignment lookup. Its EoF state here decides
                    ' between Add and Update below, so it must not be queried again before that
                    ' choice.
                    oRS.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" & IXVINOR_ClassLib.Objets.StrClean(Form) & "' AND ""ItemID""='" & IXVINOR_ClassLib.Objets.StrClean(Item) & "' AND ""ColID""='" & IXVINOR_ClassLib.Objets.StrClean(Col) & "'")
                    ' Loading the existing record first means the properties set next overwrite
                    ' that assignment instead of creating a second one for the same key.
                    If Not oRS.EoF Then oFS.GetByKey(oRS.Fields.Item("IndexID").Value)

                    oFS.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
                    oFS.FormID = Form
                    oFS.ItemID = Item
                    If Col IsNot Nothing Then oFS.ColumnID = Col
                    oFS.QueryID = IntrnalKey

                    If OnUpdatedItem IsNot Nothing Then
                        ' With the default Col of "-1", Col is not Nothing, so ByField is set to
                        ' tNO; tYES applies only when Col is passed as Nothing. Refresh and
                        ' FieldID tie the search to the field named by OnUpdatedItem.
                        oFS.ByField = IIf(Col Is Nothing, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                        oFS.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                        oFS.FieldID = OnUpdatedItem
                    End If

                    Dim lRetCode As Integer

                    If oRS.EoF Then
                        lRetCode = oFS.Add()
                    Else
                        lRetCode = oFS.Update()
                    End If

                    ' A non-zero return code from Add or Update releases both COM objects and
                    ' reports -1; the DI error text is not read here.
                    If lRetCode <> 0 Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oFS)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
                        Return -1
                    End If

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oFS)
                End If
                ' Reached on every successful path, including the one where Form or Item was
                ' Nothing.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRS)
                Return 0
            End Function

            ''' <summary>
            ''' Reads the query name bound to a form, item and column through a CSHS to OUQR join,
            ''' using the same key columns that AssignFormatedSearch checks. The text returned is
            ''' whatever SBOTools.GetSelect yields for that query.
            ''' </summary>
            Public Shared Function GetAssignedFormatedSearchName(ByVal Form As String, ByVal Item As String, Optional ByVal Col As String = "-1") As String
                Return SBOTools.GetSelect("SELECT ""QName"" FROM ""CSHS"" LEFT JOIN ""OUQR"" ON ""OUQR"".""IntrnalKey""=""CSHS"".""QueryId"" WHERE ""FormID""='" & IXVINOR_ClassLib.Objets.StrClean(Form) & "' AND ""ItemID""='" & IXVINOR_ClassLib.Objets.StrClean(Item) & "' AND ""ColID""='" & IXVINOR_ClassLib.Objets.StrClean(Col) & "'")
            End Function


#End Region

        End Class

    End Class


    Partial Public Class DI

        ''' <summary>
        ''' Shared across the DI partial class; it starts as Nothing here, so code that reads it
        ''' must allow for the unset value.
        ''' </summary>
        Public Shared DIMAP As DIPropertyDBFieldNameMapping = Nothing

    End Class

End Class
