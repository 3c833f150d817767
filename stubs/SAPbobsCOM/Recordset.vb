' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): Recordset, Fields and Field.
' DoQuery runs the statement on the company schema through the HANA fixes of the ADODB stand-in
' and keeps the rows it returns. As in SAP B1, a NULL reads as the empty value of the column's
' type ("", 0, 30/12/1899).
Imports System.Runtime.InteropServices

''' <summary>
''' Here the recordset has no BoF, MoveLast or MovePrevious, which the DI API's Recordset offers, so
''' code that walks rows backwards or tests the start of the result does not build against this
''' stub.
''' </summary>
Public Interface IRecordset
    ReadOnly Property Fields As Fields
    ReadOnly Property EoF As Boolean
    ReadOnly Property RecordCount As Integer
    Sub DoQuery(ByVal QueryStr As String)
    Sub MoveFirst()
    Sub MoveNext()
    Function GetAsXML() As String
End Interface

Public Interface Recordset
    Inherits IRecordset
End Interface

Public Interface IFields
    Inherits IEnumerable
    ReadOnly Property Count As Integer
    Function Item(ByVal Index As Object) As Field
End Interface

Public Interface Fields
    Inherits IFields
End Interface

''' <summary>
''' The DI API's Field also has Description, Size, SubType and ValidValues; this stub offers only
''' the six members below, so code reading any of the others does not build against it.
''' </summary>
Public Interface IField
    ReadOnly Property Name As String
    ReadOnly Property Type As BoFieldTypes
    Property Value As Object
    ReadOnly Property IsNull As BoYesNoEnum
    ReadOnly Property DefaultValue As String
    ReadOnly Property LinkedTable As String
End Interface

Public Interface Field
    Inherits IField
End Interface

''' <summary>
''' What a Fields collection reads: named, typed values of the current row.
''' </summary>
Friend Interface IFieldSource
    Function FieldCount() As Integer
    Function FieldName(index As Integer) As String
    Function FieldType(index As Integer) As BoFieldTypes
    Function GetFieldValue(index As Integer) As Object
    Sub SetFieldValue(index As Integer, value As Object)
    Function FieldIsNull(index As Integer) As Boolean
    Function FieldDefault(index As Integer) As String
    Function FieldLinkedTable(index As Integer) As String
End Interface

Public Class RecordsetClass
    Inherits ComObject
    Implements Recordset, IFieldSource

    Private ReadOnly Comp As CompanyClass
    Private Result As New QueryResult
    Private Types As New List(Of BoFieldTypes)
    Private Position As Integer

    Friend Sub New(company As CompanyClass)
        Comp = company
    End Sub

    ''' <summary>
    ''' Runs the statement; an error is thrown as the DI API throws it, with SAP's message form.
    ''' </summary>
    Public Sub DoQuery(ByVal QueryStr As String) Implements IRecordset.DoQuery
        Dim r As QueryResult
        Try
            r = Comp.Run(ADODB.HanaOnPostgres.FixStatement(QueryStr))
        Catch ex As Npgsql.PostgresException
            Comp.SetError(CompanyClass.ErrStatement, ex.Message)
            Throw New COMException("1). [SAP AG][LIBODBCHDB DLL][HDBODBC] " & ex.MessageText & " '" & QueryStr & "'", CompanyClass.ErrStatement)
        End Try
        Load(r)
    End Sub

    ''' <summary>
    ''' Holds the rows given (by DoQuery or by the bridge's queries), on the first one.
    ''' </summary>
    Friend Sub Load(r As QueryResult)
        Result = r
        Types = r.TypeNames.Select(Function(t) FieldTypeOf(t)).ToList()
        Position = 0
    End Sub

    Friend Shared Function FieldTypeOf(pgType As String) As BoFieldTypes
        Select Case pgType.ToLowerInvariant()
            Case "smallint", "integer", "bigint", "tinyint"
                Return BoFieldTypes.db_Numeric
            Case "numeric", "double precision", "real", "money"
                Return BoFieldTypes.db_Float
            Case "date", "timestamp without time zone", "timestamp with time zone", "datetime"
                Return BoFieldTypes.db_Date
            Case "text", "ntext", "nclob"
                Return BoFieldTypes.db_Memo
            Case Else
                Return BoFieldTypes.db_Alpha
        End Select
    End Function

    ''' <summary>
    ''' The value a SAP B1 field of this type gives for a database value (NULL included).
    ''' </summary>
    Friend Shared Function SboValue(value As Object, type As BoFieldTypes) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then
            Select Case type
                Case BoFieldTypes.db_Numeric : Return 0
                Case BoFieldTypes.db_Float : Return 0.0
                Case BoFieldTypes.db_Date : Return #12/30/1899#
                Case Else : Return ""
            End Select
        End If
        Select Case True
            Case TypeOf value Is Decimal, TypeOf value Is Single : Return CDbl(value)
            Case TypeOf value Is Short : Return CInt(value)
            Case TypeOf value Is Long AndAlso CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue : Return CInt(value)
        End Select
        Return value
    End Function

    Public ReadOnly Property Fields As Fields Implements IRecordset.Fields
        Get
            Return New FieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean Implements IRecordset.EoF
        Get
            Return Position >= Result.Rows.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer Implements IRecordset.RecordCount
        Get
            Return Result.Rows.Count
        End Get
    End Property

    Public Sub MoveFirst() Implements IRecordset.MoveFirst
        Position = 0
    End Sub

    Public Sub MoveNext() Implements IRecordset.MoveNext
        If Position < Result.Rows.Count Then Position += 1
    End Sub

    ''' <summary>
    ''' The rows as XML: one row element per row, one element per column; a result without rows
    ''' gives one row of empty elements, so that its columns can still be read.
    ''' </summary>
    Public Function GetAsXML() As String Implements IRecordset.GetAsXML
        Dim sb As New System.Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-16""?><BOM><BO><AdmInfo><Object>oRecordset</Object></AdmInfo><Recordset>")
        Dim rows As IEnumerable(Of Object()) = Result.Rows
        If Result.Rows.Count = 0 Then rows = {New Object(Result.Names.Count - 1) {}}
        For Each row As Object() In rows
            sb.Append("<row>")
            For i As Integer = 0 To Result.Names.Count - 1
                Dim text As String = If(row(i) Is Nothing OrElse row(i) Is DBNull.Value, "", XmlText(row(i)))
                Dim tag As String = Xml.XmlConvert.EncodeLocalName(Result.Names(i))
                If text = "" Then
                    sb.Append("<" & tag & "/>")
                Else
                    sb.Append("<" & tag & ">" & Security.SecurityElement.Escape(text) & "</" & tag & ">")
                End If
            Next
            sb.Append("</row>")
        Next
        sb.Append("</Recordset></BO></BOM>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A value as the DI XML writes it: dates as yyyyMMdd, numbers with a '.'.
    ''' </summary>
    Friend Shared Function XmlText(value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMdd")
        If TypeOf value Is [Enum] Then Return value.ToString()
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function FieldCount() As Integer Implements IFieldSource.FieldCount
        Return Result.Names.Count
    End Function

    Private Function FieldName(index As Integer) As String Implements IFieldSource.FieldName
        Return Result.Names(index)
    End Function

    Private Function FieldType(index As Integer) As BoFieldTypes Implements IFieldSource.FieldType
        Return Types(index)
    End Function

    Private Function GetFieldValue(index As Integer) As Object Implements IFieldSource.GetFieldValue
        Return SboValue(If(EoF, Nothing, Result.Rows(Position)(index)), Types(index))
    End Function

    Private Sub SetFieldValue(index As Integer, value As Object) Implements IFieldSource.SetFieldValue
        If EoF Then Throw New COMException("Aucun enregistrement courant", CompanyClass.ErrGeneral)
        Result.Rows(Position)(index) = value
    End Sub

    Private Function FieldIsNull(index As Integer) As Boolean Implements IFieldSource.FieldIsNull
        Return EoF OrElse Result.Rows(Position)(index) Is DBNull.Value
    End Function

    ' A column of a query has no default value nor linked table of its own.
    Private Function FieldDefault(index As Integer) As String Implements IFieldSource.FieldDefault
        Return ""
    End Function

    Private Function FieldLinkedTable(index As Integer) As String Implements IFieldSource.FieldLinkedTable
        Return ""
    End Function
End Class

Public Class FieldsClass
    Inherits ComObject
    Implements Fields

    Private ReadOnly Source As IFieldSource

    Friend Sub New(source As IFieldSource)
        Me.Source = source
    End Sub

    Public ReadOnly Property Count As Integer Implements IFields.Count
        Get
            Return Source.FieldCount()
        End Get
    End Property

    ''' <summary>
    ''' A field by position or by name (names compare without case, as in HANA's quoted-name
    ''' lookups of the DI API).
    ''' </summary>
    Public Function Item(ByVal Index As Object) As Field Implements IFields.Item
        If TypeOf Index Is String Then
            For i As Integer = 0 To Source.FieldCount() - 1
                If String.Equals(Source.FieldName(i), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return New FieldClass(Source, i)
            Next
            Throw New COMException("Champ introuvable : " & CStr(Index), CompanyClass.ErrGeneral)
        End If
        Dim n As Integer = CInt(Index)
        If n < 0 OrElse n >= Source.FieldCount() Then Throw New COMException("Index de champ hors limites : " & n.ToString, CompanyClass.ErrGeneral)
        Return New FieldClass(Source, n)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, Source.FieldCount()).Select(Function(i) New FieldClass(Source, i)).GetEnumerator()
    End Function
End Class

Public Class FieldClass
    Inherits ComObject
    Implements Field

    Private ReadOnly Source As IFieldSource
    Private ReadOnly Index As Integer

    Friend Sub New(source As IFieldSource, index As Integer)
        Me.Source = source
        Me.Index = index
    End Sub

    Public ReadOnly Property Name As String Implements IField.Name
        Get
            Return Source.FieldName(Index)
        End Get
    End Property

    Public ReadOnly Property Type As BoFieldTypes Implements IField.Type
        Get
            Return Source.FieldType(Index)
        End Get
    End Property

    Public Property Value As Object Implements IField.Value
        Get
            Return Source.GetFieldValue(Index)
        End Get
        Set(value As Object)
            Source.SetFieldValue(Index, value)
        End Set
    End Property

    Public ReadOnly Property IsNull As BoYesNoEnum Implements IField.IsNull
        Get
            Return If(Source.FieldIsNull(Index), BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        End Get
    End Property

    Public ReadOnly Property DefaultValue As String Implements IField.DefaultValue
        Get
            Return Source.FieldDefault(Index)
        End Get
    End Property

    Public ReadOnly Property LinkedTable As String Implements IField.LinkedTable
        Get
            Return Source.FieldLinkedTable(Index)
        End Get
    End Property
End Class
