' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): what every DI data object shares.
' An object's values are the properties of its interface I<Name>; one reflection-based mapping
' reads and writes them as the columns of its SAP table (the property name, or the name a Column
' attribute gives), as the user fields U_x of that table, and as the row elements of the DI XML
' (BOM/BO/<Name>/row). Objects with lines hold one current line, as in the DI API, and keep the
' others as saved values.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Globalization

''' <summary>
''' The column a property is kept in, when its name differs from the property's.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Friend NotInheritable Class ColumnAttribute
    Inherits Attribute
    Public ReadOnly Name As String
    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

Public MustInherit Class DataObject
    Inherits ComObject

    Friend ReadOnly Comp As CompanyClass
    ' The interface I<Name> whose properties are the values.
    Friend ReadOnly Shape As Type
    ' The table the values are kept in (the lines table for lines).
    Friend Table As String
    ' Values of the user fields (U_x columns of Table), by column name.
    Friend ReadOnly UserValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly UserTypes As New Dictionary(Of String, BoFieldTypes)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(company As CompanyClass, shape As Type, table As String)
        Comp = company
        Me.Shape = shape
        Me.Table = table
        ' Values a class does not initialise itself start empty ("", 0, no date).
        For Each p As PropertyInfo In ValueProperties()
            SetLoaded(p, ToProperty(Nothing, p.PropertyType))
        Next
        ResetUserFields()
    End Sub

    ''' <summary>
    ''' The XML element of the object: its interface name without the I.
    ''' </summary>
    Friend ReadOnly Property XmlName As String
        Get
            Return Shape.Name.Substring(1)
        End Get
    End Property

#Region "Reflection mapping"
    Friend Shared Function IsValueType(t As Type) As Boolean
        Return t Is GetType(String) OrElse t Is GetType(Integer) OrElse t Is GetType(Double) OrElse t Is GetType(Date) OrElse t.IsEnum
    End Function

    ''' <summary>
    ''' The properties holding values (text, numbers, dates, enumerations).
    ''' </summary>
    Friend Function ValueProperties() As IEnumerable(Of PropertyInfo)
        ' The Count of a line collection is not a value of its lines.
        Return Shape.GetProperties().Where(Function(p) IsValueType(p.PropertyType) AndAlso p.GetIndexParameters().Length = 0 AndAlso
                                               Not (p.Name = "Count" AndAlso TypeOf Me Is DataLines))
    End Function

    ''' <summary>
    ''' The properties holding lines: their type is the interface of a line collection.
    ''' </summary>
    Friend Function LineProperties() As IEnumerable(Of PropertyInfo)
        Return Shape.GetProperties().Where(Function(p) p.PropertyType.IsInterface AndAlso p.PropertyType.GetInterface("I" & p.PropertyType.Name) IsNot Nothing AndAlso
                                               TypeOf p.GetValue(Me, Nothing) Is DataLines)
    End Function

    Friend Shared Function ColumnOf(p As PropertyInfo) As String
        Dim a As ColumnAttribute = p.GetCustomAttribute(Of ColumnAttribute)()
        Return If(a Is Nothing, p.Name, a.Name)
    End Function

    Friend Function PropertyOfColumn(column As String) As PropertyInfo
        Return ValueProperties().FirstOrDefault(Function(p) String.Equals(ColumnOf(p), column, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The code an enumeration value has in the SAP tables, or its number.
    ''' </summary>
    Friend Shared Function EnumCode(value As Object) As Object
        Dim f As FieldInfo = value.GetType().GetField([Enum].GetName(value.GetType(), value))
        Dim a As DbCodeAttribute = If(f Is Nothing, Nothing, f.GetCustomAttribute(Of DbCodeAttribute)())
        If a Is Nothing Then Return Convert.ToInt32(value)
        Return a.Code
    End Function

    ''' <summary>
    ''' The enumeration value of a code of the SAP tables (or of its number when it has no code).
    ''' </summary>
    Friend Shared Function EnumOfCode(t As Type, code As Object) As Object
        Dim text As String = Convert.ToString(code, CultureInfo.InvariantCulture).Trim()
        For Each f As FieldInfo In t.GetFields(BindingFlags.Public Or BindingFlags.Static)
            Dim a As DbCodeAttribute = f.GetCustomAttribute(Of DbCodeAttribute)()
            If a IsNot Nothing AndAlso String.Equals(a.Code, text, StringComparison.OrdinalIgnoreCase) Then Return f.GetValue(Nothing)
        Next
        If IsNumeric(text) Then Return [Enum].ToObject(t, CInt(text))
        Return [Enum].Parse(t, text, True)
    End Function

    ''' <summary>
    ''' A database value as the property gives it (NULL as the empty value of its type).
    ''' </summary>
    Friend Shared Function ToProperty(value As Object, t As Type) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then
            If t Is GetType(String) Then Return ""
            If t Is GetType(Date) Then Return #12/30/1899#
            If t.IsEnum Then Return [Enum].ToObject(t, [Enum].GetValues(t).GetValue(0))
            Return Activator.CreateInstance(t)
        End If
        If t.IsEnum Then Return EnumOfCode(t, value)
        If t Is GetType(String) AndAlso TypeOf value Is Date Then Return CDate(value).ToString("yyyyMMdd")
        Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A property value as its column keeps it (an empty date as NULL).
    ''' </summary>
    Friend Shared Function ToColumn(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is [Enum] Then
            Dim code As Object = EnumCode(value)
            Return If(TypeOf code Is String, code, CObj(CInt(code)))
        End If
        If TypeOf value Is Date AndAlso (CDate(value) = #12/30/1899# OrElse CDate(value) = Date.MinValue) Then Return DBNull.Value
        If TypeOf value Is Double Then Return CDec(value)
        Return value
    End Function

    ''' <summary>
    ''' A value from the text of an XML element (dates as yyyyMMdd, numbers with a '.', enumerations
    ''' by name, number or code).
    ''' </summary>
    Friend Shared Function FromText(text As String, t As Type) As Object
        If t Is GetType(String) Then Return text
        If text.Trim() = "" Then Return ToProperty(Nothing, t)
        If t.IsEnum Then
            If [Enum].GetNames(t).Any(Function(n) String.Equals(n, text.Trim(), StringComparison.OrdinalIgnoreCase)) Then Return [Enum].Parse(t, text.Trim(), True)
            Return EnumOfCode(t, text)
        End If
        If t Is GetType(Date) Then
            Dim d As Date
            If Date.TryParseExact(text.Trim(), {"yyyyMMdd", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Date.Parse(text, CultureInfo.CurrentCulture)
        End If
        Return Convert.ChangeType(Double.Parse(text.Trim(), CultureInfo.InvariantCulture), t, CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function ToText(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return ""
        If TypeOf value Is Date AndAlso (CDate(value) = #12/30/1899# OrElse CDate(value) = Date.MinValue) Then Return ""
        Return RecordsetClass.XmlText(value)
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' Empties the object: every value, user field and line.
    ''' </summary>
    Friend Overridable Sub Clear()
        For Each p As PropertyInfo In ValueProperties()
            SetLoaded(p, ToProperty(Nothing, p.PropertyType))
        Next
        ResetUserFields()
        For Each p As PropertyInfo In LineProperties()
            CType(p.GetValue(Me, Nothing), DataLines).Clear()
        Next
    End Sub

    Friend Sub ResetUserFields()
        UserValues.Clear()
        UserTypes.Clear()
        If Table Is Nothing Then Return
        For Each c As KeyValuePair(Of String, BoFieldTypes) In Comp.UserColumns(Table)
            UserTypes(c.Key) = c.Value
            UserValues(c.Key) = DBNull.Value
        Next
    End Sub

    ''' <summary>
    ''' Sets the values from a row of the table (column name -> database value).
    ''' </summary>
    Friend Sub LoadRow(row As IDictionary(Of String, Object))
        For Each p As PropertyInfo In ValueProperties()
            Dim v As Object = Nothing
            If row.TryGetValue(ColumnOf(p), v) Then SetLoaded(p, ToProperty(v, p.PropertyType))
        Next
        For Each k As String In UserTypes.Keys.ToList()
            Dim v As Object = Nothing
            If row.TryGetValue(k, v) Then UserValues(k) = v
        Next
    End Sub

    ''' <summary>
    ''' Sets a value read from the database, read-only properties included.
    ''' </summary>
    Friend Sub SetLoaded(p As PropertyInfo, value As Object)
        If p.CanWrite Then
            p.SetValue(Me, value, Nothing)
            Return
        End If
        ' A read-only auto-property: its backing field.
        Dim t As Type = Me.GetType()
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField("_" & p.Name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then
                f.SetValue(Me, value)
                Return
            End If
            t = t.BaseType
        End While
    End Sub

    ''' <summary>
    ''' The values as the columns of the table keep them (column name -> database value).
    ''' </summary>
    Friend Overridable Function RowValues() As Dictionary(Of String, Object)
        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As PropertyInfo In ValueProperties()
            row(ColumnOf(p)) = ToColumn(p.GetValue(Me, Nothing))
        Next
        For Each kv In UserValues
            row(kv.Key) = UserColumnValue(kv.Key, kv.Value)
        Next
        Return row
    End Function

    Private Function UserColumnValue(column As String, value As Object) As Object
        If value Is DBNull.Value Then Return DBNull.Value
        Select Case UserTypes(column)
            Case BoFieldTypes.db_Date
                If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then Return DBNull.Value
                Return ToColumn(CDate(value))
            Case BoFieldTypes.db_Numeric
                Return If(value Is Nothing OrElse value.ToString() = "", CObj(DBNull.Value), CObj(Convert.ToInt32(value, CultureInfo.InvariantCulture)))
            Case BoFieldTypes.db_Float
                Return If(value Is Nothing OrElse value.ToString() = "", CObj(DBNull.Value), CObj(Convert.ToDecimal(value, CultureInfo.InvariantCulture)))
            Case Else
                Return If(value Is Nothing, CObj(DBNull.Value), CObj(Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Select
    End Function

    ''' <summary>
    ''' The values of the object (properties and user fields, by name) and of its lines.
    ''' </summary>
    Friend Overridable Function Snapshot() As Dictionary(Of String, Object)
        Dim s As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As PropertyInfo In ValueProperties()
            s(p.Name) = p.GetValue(Me, Nothing)
        Next
        For Each kv In UserValues
            s(kv.Key) = kv.Value
        Next
        For Each p As PropertyInfo In LineProperties()
            s("#" & p.Name) = CType(p.GetValue(Me, Nothing), DataLines).SnapshotLines()
        Next
        Return s
    End Function

    Friend Overridable Sub Restore(s As Dictionary(Of String, Object))
        For Each p As PropertyInfo In ValueProperties()
            Dim v As Object = Nothing
            If s.TryGetValue(p.Name, v) Then SetLoaded(p, v)
        Next
        For Each k As String In UserValues.Keys.ToList()
            Dim v As Object = Nothing
            If s.TryGetValue(k, v) Then UserValues(k) = v
        Next
        For Each p As PropertyInfo In LineProperties()
            Dim v As Object = Nothing
            If s.TryGetValue("#" & p.Name, v) Then CType(p.GetValue(Me, Nothing), DataLines).RestoreLines(CType(v, List(Of Dictionary(Of String, Object))))
        Next
    End Sub
#End Region

#Region "XML"
    ''' <summary>
    ''' One row element with an element per value and per user field.
    ''' </summary>
    Friend Sub WriteXmlRow(x As Xml.XmlWriter)
        x.WriteStartElement("row")
        For Each p As PropertyInfo In ValueProperties()
            x.WriteElementString(p.Name, ToText(p.GetValue(Me, Nothing)))
        Next
        For Each kv In UserValues
            x.WriteElementString(kv.Key, ToText(kv.Value))
        Next
        x.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Takes the values a row element gives; values it leaves out keep theirs.
    ''' </summary>
    Friend Sub ReadXmlRow(row As Xml.XmlNode)
        For Each e As Xml.XmlNode In row.ChildNodes
            If e.NodeType <> Xml.XmlNodeType.Element Then Continue For
            If UserValues.ContainsKey(e.Name) Then
                Dim t As BoFieldTypes = UserTypes(e.Name)
                UserValues(e.Name) = If(t = BoFieldTypes.db_Alpha OrElse t = BoFieldTypes.db_Memo, CObj(e.InnerText),
                                        If(e.InnerText.Trim() = "", DBNull.Value, FromText(e.InnerText, If(t = BoFieldTypes.db_Date, GetType(Date), If(t = BoFieldTypes.db_Numeric, GetType(Integer), GetType(Double))))))
                Continue For
            End If
            Dim p As PropertyInfo = Shape.GetProperty(e.Name)
            If p IsNot Nothing AndAlso IsValueType(p.PropertyType) Then SetLoaded(p, FromText(e.InnerText, p.PropertyType))
        Next
    End Sub
#End Region

End Class

''' <summary>
''' A collection of lines (Document_Lines, ValidValuesMD...): the properties are those of the
''' current line; SetCurrentLine and Add switch it. A new collection holds one empty line.
''' </summary>
Public MustInherit Class DataLines
    Inherits DataObject

    ' The lines' values (the current one as it was when left).
    Private Lines As List(Of Dictionary(Of String, Object))
    Private Current As Integer
    Private Blank As Dictionary(Of String, Object)

    ' Column of the lines table holding the key of the object (DocEntry, CardCode...), column
    ' numbering the lines, and for lines of lines the column and XML element naming their line.
    Friend LinkColumn As String
    Friend LineColumn As String
    Friend ParentLineColumn As String
    Friend ParentLineProperty As String
    ' Number of the first line in the lines table (0, or 1 where SAP B1 counts from 1).
    Friend FirstLine As Integer = 0

    Friend Sub New(company As CompanyClass, shape As Type, table As String, Optional linkColumn As String = Nothing, Optional lineColumn As String = Nothing,
                   Optional parentLineColumn As String = Nothing, Optional parentLineProperty As String = Nothing)
        MyBase.New(company, shape, table)
        Me.LinkColumn = linkColumn
        Me.LineColumn = lineColumn
        Me.ParentLineColumn = parentLineColumn
        Me.ParentLineProperty = parentLineProperty
    End Sub

    ''' <summary>
    ''' For lines of lines in the XML: the current row names the line (by position) it belongs to.
    ''' </summary>
    Friend Sub SetParentLine(parent As DataLines, index As Integer)
        SetLoaded(Shape.GetProperty(ParentLineProperty), index)
    End Sub

    Friend Function RowIsOfLine(row As Xml.XmlNode, parent As DataLines, index As Integer) As Boolean
        Dim e As Xml.XmlNode = row.SelectSingleNode(ParentLineProperty)
        Return e IsNot Nothing AndAlso e.InnerText.Trim() = index.ToString
    End Function

    ''' <summary>
    ''' Called last by the constructor of each collection, once its own initial values are set:
    ''' they are those of an empty line.
    ''' </summary>
    Friend Sub TakeBlank()
        Blank = Snapshot()
        Lines = New List(Of Dictionary(Of String, Object)) From {Copy(Blank)}
        Current = 0
    End Sub

    Private Function Saved() As List(Of Dictionary(Of String, Object))
        If Lines Is Nothing Then TakeBlank()
        Return Lines
    End Function

    Private Shared Function Copy(line As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(line, StringComparer.OrdinalIgnoreCase)
    End Function

    Friend ReadOnly Property LineCount As Integer
        Get
            Return Saved().Count
        End Get
    End Property

    Friend Sub GoToLine(index As Integer)
        Saved()
        If index < 0 OrElse index >= Lines.Count Then Throw New COMException("Index de ligne hors limites : " & index.ToString, CompanyClass.ErrGeneral)
        Lines(Current) = Snapshot()
        Current = index
        Restore(Lines(index))
    End Sub

    ''' <summary>
    ''' Adds an empty line at the end and makes it the current one.
    ''' </summary>
    Friend Sub AddLine()
        Saved()(Current) = Snapshot()
        Lines.Add(Copy(Blank))
        Current = Lines.Count - 1
        Restore(Lines(Current))
    End Sub

    ''' <summary>
    ''' Removes the current line; the next one (or the last) becomes current.
    ''' </summary>
    Friend Sub DeleteLine()
        Saved().RemoveAt(Current)
        If Lines.Count = 0 Then Lines.Add(Copy(Blank))
        Current = Math.Min(Current, Lines.Count - 1)
        Restore(Lines(Current))
    End Sub

    Friend Function SnapshotLines() As List(Of Dictionary(Of String, Object))
        Saved()(Current) = Snapshot()
        Return Lines.Select(Function(l) Copy(l)).ToList()
    End Function

    Friend Sub RestoreLines(values As List(Of Dictionary(Of String, Object)))
        Saved()
        Lines = values.Select(Function(l) Copy(l)).ToList()
        If Lines.Count = 0 Then Lines.Add(Copy(Blank))
        Current = 0
        Restore(Lines(0))
    End Sub

    ''' <summary>
    ''' Back to one empty line.
    ''' </summary>
    Friend Overrides Sub Clear()
        Saved()
        Lines = New List(Of Dictionary(Of String, Object)) From {Copy(Blank)}
        Current = 0
        Restore(Lines(0))
    End Sub

    ''' <summary>
    ''' True when the line holds no value of its own (a line added and never filled).
    ''' </summary>
    Friend Function IsBlank(line As Dictionary(Of String, Object)) As Boolean
        Saved()
        For Each kv In Blank
            If kv.Key.StartsWith("#") Then Continue For
            Dim v As Object = Nothing
            If line.TryGetValue(kv.Key, v) AndAlso Not Equals(v, kv.Value) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Each line in turn as the current line (the current one is kept afterwards).
    ''' </summary>
    Friend Iterator Function EachLine() As IEnumerable(Of Integer)
        Dim keep As Integer = Current
        For i As Integer = 0 To Saved().Count - 1
            GoToLine(i)
            Yield i
        Next
        GoToLine(keep)
    End Function

    ''' <summary>
    ''' Sets the lines from rows of the lines table.
    ''' </summary>
    Friend Sub LoadRows(rows As List(Of Dictionary(Of String, Object)))
        Clear()
        For i As Integer = 0 To rows.Count - 1
            If i > 0 Then AddLine()
            LoadRow(rows(i))
        Next
        If rows.Count > 0 Then GoToLine(0)
    End Sub

    Friend Sub WriteXml(x As Xml.XmlWriter)
        x.WriteStartElement(XmlName)
        For Each i As Integer In EachLine()
            If IsBlank(Snapshot()) Then Continue For
            WriteXmlRow(x)
        Next
        x.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The lines an XML gives replace the lines held.
    ''' </summary>
    Friend Sub ReadXml(rows As IEnumerable(Of Xml.XmlNode))
        Clear()
        Dim i As Integer = 0
        For Each row As Xml.XmlNode In rows
            If i > 0 Then AddLine()
            ReadXmlRow(row)
            i += 1
        Next
        If i > 0 Then GoToLine(0)
    End Sub
End Class
