' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the data sources of a form.
' User data sources hold their values as text; DataTables hold typed cells (String, Integer,
' Double, Date by column type), run their queries on the company database through the DI API
' stand-in's Recordset, and read and write the client's DataTable XML (dates as yyyyMMdd,
' numbers with a period).

Imports System.Globalization
Imports System.Xml

Public Class UserDataSources
    Inherits UiObject

    Private ReadOnly _List As New List(Of UserDataSource)

    Public ReadOnly Property Count As Integer
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' By UID, or by position (0-based).
    ''' </summary>
    Public Function Item(ByVal Index As Object) As UserDataSource
        If TypeOf Index Is String Then
            For Each oSource As UserDataSource In _List
                If oSource.UID = CStr(Index) Then Return oSource
            Next
            Throw New Exception("Source de données utilisateur introuvable [" & CStr(Index) & "]")
        End If
        Return _List(CInt(Index))
    End Function

    Public Function Add(ByVal UID As String, ByVal DataType As BoDataType) As UserDataSource
        For Each oSource As UserDataSource In _List
            If oSource.UID = UID Then Throw New Exception("Source de données utilisateur déjà présente [" & UID & "]")
        Next
        Dim oNew As New UserDataSource(UID, DataType)
        _List.Add(oNew)
        Return oNew
    End Function
End Class

Public Class UserDataSource
    Inherits UiObject

    Public ReadOnly Property UID As String
    Public ReadOnly Property DataType As BoDataType
    Public Property ValueEx As String = ""

    Friend Sub New(pUID As String, pDataType As BoDataType)
        UID = pUID
        DataType = pDataType
    End Sub

    ''' <summary>
    ''' In this stub Value only reads and writes ValueEx, with no conversion. In the SAP Business
    ''' One client, Value uses the user's display format for dates and numbers, while ValueEx keeps
    ''' the locale-independent text.
    ''' </summary>
    Public Property Value As String
        Get
            Return ValueEx
        End Get
        Set(value As String)
            ValueEx = value
        End Set
    End Property
End Class

Public Class DBDataSources
    Inherits UiObject

    Private ReadOnly _List As New List(Of DBDataSource)

    Public ReadOnly Property Count As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As DBDataSource
        If TypeOf Index Is String Then
            For Each oSource As DBDataSource In _List
                If oSource.TableName = CStr(Index) Then Return oSource
            Next
            Throw New Exception("Source de données introuvable [" & CStr(Index) & "]")
        End If
        Return _List(CInt(Index))
    End Function

    Public Function Add(ByVal TableName As String) As DBDataSource
        Dim oNew As New DBDataSource(TableName)
        _List.Add(oNew)
        Return oNew
    End Function
End Class

''' <summary>
''' The records of a table shown on a form: field values as text, by field name and record.
''' </summary>
Public Class DBDataSource
    Inherits UiObject

    Private ReadOnly _Records As New List(Of Dictionary(Of String, String))

    Public ReadOnly Property TableName As String

    Friend Sub New(pTableName As String)
        TableName = pTableName
    End Sub


    Public Function GetValue(ByVal Index As Object, ByVal RecordNumber As Integer) As String
        Dim sValue As String = Nothing
        If RecordNumber >= _Records.Count OrElse Not _Records(RecordNumber).TryGetValue(CStr(Index), sValue) Then Throw New Exception("Champ " & TableName & "." & CStr(Index) & " sans valeur à l'enregistrement " & RecordNumber.ToString)
        Return sValue
    End Function

    ''' <summary>
    ''' Records up to RecordNumber are created as needed.
    ''' </summary>
    Public Sub SetValue(ByVal Index As Object, ByVal RecordNumber As Integer, ByVal NewVal As String)
        While _Records.Count <= RecordNumber
            _Records.Add(New Dictionary(Of String, String))
        End While
        _Records(RecordNumber)(CStr(Index)) = NewVal
    End Sub
End Class

Public Class DataTables
    Inherits UiObject

    Private ReadOnly _Form As Form
    Private ReadOnly _List As New List(Of DataTable)

    Friend Sub New(pForm As Form)
        _Form = pForm
    End Sub

    Public Function Item(ByVal Index As Object) As DataTable
        If TypeOf Index Is String Then
            For Each oTable As DataTable In _List
                If oTable.UniqueID = CStr(Index) Then Return oTable
            Next
            Throw New Exception("DataTable introuvable [" & CStr(Index) & "]")
        End If
        Return _List(CInt(Index))
    End Function

    Public Function Add(ByVal UID As String) As DataTable
        For Each oTable As DataTable In _List
            If oTable.UniqueID = UID Then Throw New Exception("DataTable déjà présente [" & UID & "]")
        Next
        Dim oNew As New DataTable(_Form, UID)
        _List.Add(oNew)
        Return oNew
    End Function
End Class

Public Class DataTable
    Inherits UiObject

    Private ReadOnly _Form As Form
    Friend ReadOnly Cells As New List(Of List(Of Object))
    ''' <summary>
    ''' Change whenever the rows (Version) or the columns (ColumnsVersion) are replaced, so a grid
    ''' shows the new content.
    ''' </summary>
    Friend Version As Integer = 0
    Friend ColumnsVersion As Integer = 0

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Columns As DataColumns
    Public ReadOnly Property Rows As DataRows

    Friend Sub New(pForm As Form, pUID As String)
        _Form = pForm
        UniqueID = pUID
        Columns = New DataColumns(Me)
        Rows = New DataRows(Me)
    End Sub

    ''' <summary>
    ''' Column by name or by position.
    ''' </summary>
    Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
        Return Cells(rowIndex)(Columns.IndexOf(Column))
    End Function

    Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
        Dim iCol As Integer = Columns.IndexOf(Column)
        Cells(rowIndex)(iCol) = Typed(Columns.Item(iCol).Type, Value)
    End Sub

    ''' <summary>
    ''' Runs the query on the company database: the columns become those of the result, typed from
    ''' the DI field types, and the rows its rows.
    ''' </summary>
    Public Sub ExecuteQuery(ByVal Query As String)
        Dim oComp As SAPbobsCOM.Company = _Form.App.Company.GetDICompany()
        Dim oRS As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery(Query)
        Columns.Clear()
        Cells.Clear()
        For i As Integer = 0 To oRS.Fields.Count - 1
            Dim oField As SAPbobsCOM.Field = oRS.Fields.Item(i)
            Select Case oField.Type
                Case SAPbobsCOM.BoFieldTypes.db_Memo : Columns.Add(oField.Name, BoFieldsType.ft_Text, 0)
                Case SAPbobsCOM.BoFieldTypes.db_Numeric : Columns.Add(oField.Name, BoFieldsType.ft_Integer, 0)
                Case SAPbobsCOM.BoFieldTypes.db_Float : Columns.Add(oField.Name, BoFieldsType.ft_Float, 0)
                Case SAPbobsCOM.BoFieldTypes.db_Date : Columns.Add(oField.Name, BoFieldsType.ft_Date, 0)
                Case Else : Columns.Add(oField.Name, BoFieldsType.ft_AlphaNumeric, 254)
            End Select
        Next
        While Not oRS.EoF
            Dim oRow As New List(Of Object)
            For i As Integer = 0 To oRS.Fields.Count - 1
                oRow.Add(Typed(Columns.Item(i).Type, oRS.Fields.Item(i).Value))
            Next
            Cells.Add(oRow)
            oRS.MoveNext()
        End While
        Version += 1
    End Sub

    Public Function SerializeAsXML(ByVal dataTableXmlSelect As BoDataTableXmlSelect) As String
        Dim oDoc As New XmlDocument
        Dim oTable As XmlElement = oDoc.AppendChild(oDoc.CreateElement("DataTable"))
        oTable.SetAttribute("Uid", UniqueID)
        If dataTableXmlSelect <> BoDataTableXmlSelect.dxs_DataOnly Then
            Dim oColumns As XmlElement = oTable.AppendChild(oDoc.CreateElement("Columns"))
            For i As Integer = 0 To Columns.Count - 1
                Dim oColumn As XmlElement = oColumns.AppendChild(oDoc.CreateElement("Column"))
                oColumn.SetAttribute("Uid", Columns.Item(i).Name)
                oColumn.SetAttribute("Type", CInt(Columns.Item(i).Type).ToString)
                oColumn.SetAttribute("MaxLength", Columns.Item(i).MaxLength.ToString)
            Next
        End If
        If dataTableXmlSelect <> BoDataTableXmlSelect.dxs_MetaData Then
            Dim oRows As XmlElement = oTable.AppendChild(oDoc.CreateElement("Rows"))
            For Each oRow As List(Of Object) In Cells
                Dim oCells As XmlElement = oRows.AppendChild(oDoc.CreateElement("Row")).AppendChild(oDoc.CreateElement("Cells"))
                For i As Integer = 0 To Columns.Count - 1
                    Dim oCell As XmlElement = oCells.AppendChild(oDoc.CreateElement("Cell"))
                    oCell.AppendChild(oDoc.CreateElement("ColumnUid")).InnerText = Columns.Item(i).Name
                    oCell.AppendChild(oDoc.CreateElement("Value")).InnerText = AsXmlText(oRow(i))
                Next
            Next
        End If
        Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & oTable.OuterXml
    End Function

    ''' <summary>
    ''' Loads columns (dxs_All, dxs_MetaData) and rows (dxs_All, dxs_DataOnly) from DataTable XML;
    ''' a cell missing from a row gets its column's empty value.
    ''' </summary>
    Public Sub LoadSerializedXML(ByVal dataTableXmlSelect As BoDataTableXmlSelect, ByVal xml As String)
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(xml)
        If dataTableXmlSelect <> BoDataTableXmlSelect.dxs_DataOnly Then
            Columns.Clear()
            For Each oColumn As XmlElement In oDoc.SelectNodes("/DataTable/Columns/Column")
                Columns.Add(oColumn.GetAttribute("Uid"), CType(CInt(Val(oColumn.GetAttribute("Type"))), BoFieldsType), CInt(Val(oColumn.GetAttribute("MaxLength"))))
            Next
        End If
        Cells.Clear()
        If dataTableXmlSelect <> BoDataTableXmlSelect.dxs_MetaData Then
            For Each oCells As XmlElement In oDoc.SelectNodes("/DataTable/Rows/Row/Cells")
                Rows.Add()
                For Each oCell As XmlElement In oCells.SelectNodes("Cell")
                    SetValue(oCell.SelectSingleNode("ColumnUid").InnerText, Cells.Count - 1, oCell.SelectSingleNode("Value")?.InnerText)
                Next
            Next
        End If
        Version += 1
    End Sub

    Private Shared Function AsXmlText(pValue As Object) As String
        If TypeOf pValue Is Date Then Return CDate(pValue).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        If TypeOf pValue Is Double Then Return CDbl(pValue).ToString(CultureInfo.InvariantCulture)
        Return CStr(pValue)
    End Function

    ''' <summary>
    ''' A value in its column's type; nothing or an empty text gives "", 0 or the empty date
    ''' (1899-12-30).
    ''' </summary>
    Friend Shared Function Typed(pType As BoFieldsType, pValue As Object) As Object
        Dim bEmpty As Boolean = pValue Is Nothing OrElse IsDBNull(pValue) OrElse (TypeOf pValue Is String AndAlso CStr(pValue).Trim = "")
        Select Case pType
            Case BoFieldsType.ft_Date
                If bEmpty Then Return Date.FromOADate(0)
                If TypeOf pValue Is Date Then Return pValue
                Dim sValue As String = CStr(pValue).Trim
                If sValue.Length = 8 AndAlso IsNumeric(sValue) Then Return Date.ParseExact(sValue, "yyyyMMdd", CultureInfo.InvariantCulture)
                Return CDate(sValue)
            Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                If bEmpty Then Return 0
                If TypeOf pValue Is String Then Return CInt(Double.Parse(CStr(pValue).Replace(",", "."), CultureInfo.InvariantCulture))
                Return CInt(pValue)
            Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate, BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent
                If bEmpty Then Return 0.0
                If TypeOf pValue Is String Then Return Double.Parse(CStr(pValue).Replace(",", "."), CultureInfo.InvariantCulture)
                Return CDbl(pValue)
            Case Else
                If bEmpty Then Return ""
                Return CStr(pValue)
        End Select
    End Function
End Class

Public Class DataColumns
    Inherits UiObject
    Implements IEnumerable

    Private ReadOnly _Table As DataTable
    Private ReadOnly _List As New List(Of DataColumn)

    Friend Sub New(pTable As DataTable)
        _Table = pTable
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _List.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As DataColumn
        Return _List(IndexOf(Index))
    End Function

    ''' <summary>
    ''' A new column; rows already there get its empty value.
    ''' </summary>
    Public Function Add(ByVal UID As String, ByVal ColFieldType As BoFieldsType, Optional ByVal MaxLength As Integer = 0) As DataColumn
        For Each oColumn As DataColumn In _List
            If oColumn.Name = UID Then Throw New Exception("Colonne déjà présente [" & UID & "]")
        Next
        Dim oNew As New DataColumn(UID, ColFieldType, MaxLength)
        _List.Add(oNew)
        For Each oRow As List(Of Object) In _Table.Cells
            oRow.Add(DataTable.Typed(ColFieldType, Nothing))
        Next
        _Table.ColumnsVersion += 1
        _Table.Version += 1
        Return oNew
    End Function

    Friend Function IndexOf(pIndex As Object) As Integer
        If TypeOf pIndex Is String Then
            For i As Integer = 0 To _List.Count - 1
                If _List(i).Name = CStr(pIndex) Then Return i
            Next
            Throw New Exception("Colonne introuvable [" & CStr(pIndex) & "]")
        End If
        Return CInt(pIndex)
    End Function

    Friend Sub Clear()
        _List.Clear()
        _Table.ColumnsVersion += 1
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _List.GetEnumerator()
    End Function
End Class

Public Class DataColumn
    Inherits UiObject

    Public ReadOnly Property Name As String
    Public ReadOnly Property Type As BoFieldsType
    Public ReadOnly Property MaxLength As Integer

    Friend Sub New(pName As String, pType As BoFieldsType, pMaxLength As Integer)
        Name = pName
        Type = pType
        MaxLength = pMaxLength
    End Sub
End Class

Public Class DataRows
    Inherits UiObject

    Private ReadOnly _Table As DataTable

    Friend Sub New(pTable As DataTable)
        _Table = pTable
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _Table.Cells.Count
        End Get
    End Property

    ''' <summary>
    ''' Appends rows holding their columns' empty values.
    ''' </summary>
    Public Sub Add(Optional ByVal Count As Integer = 1)
        For n As Integer = 1 To Count
            Dim oRow As New List(Of Object)
            For Each oColumn As DataColumn In _Table.Columns
                oRow.Add(DataTable.Typed(oColumn.Type, Nothing))
            Next
            _Table.Cells.Add(oRow)
        Next
        _Table.Version += 1
    End Sub


    Public Sub Clear()
        _Table.Cells.Clear()
        _Table.Version += 1
    End Sub
End Class
