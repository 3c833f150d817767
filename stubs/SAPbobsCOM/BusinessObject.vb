' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the behaviour every business
' object shares. GetByKey / Add / Update / Remove read and write the object's row in its SAP
' table and its lines in their tables; GetAsXML, SaveXML, Browser.ReadXml and UpdateFromXML use
' one plain XML: BOM/BO/AdmInfo/Object, then an element per table (the object's, then one per
' line collection) holding a row element per row and an element per value.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public MustInherit Class BusinessObject
    Inherits DataObject

    Friend ReadOnly ObjectType As BoObjectTypes
    ' Key column(s) of the table; with AutoKey the stand-in numbers the first one on Add.
    Friend ReadOnly KeyColumns As String()
    Friend AutoKey As Boolean
    ' Key of the row GetByKey read (Nothing for a new object).
    Friend LoadedKey As Object() = Nothing

    Friend Sub New(company As CompanyClass, objectType As BoObjectTypes, shape As Type, table As String, ParamArray keyColumns As String())
        MyBase.New(company, shape, table)
        Me.ObjectType = objectType
        Me.KeyColumns = keyColumns
    End Sub

#Region "Database"
    ''' <summary>
    ''' Reads the row of the key given (and its lines). False, with the DI error, when there is none.
    ''' </summary>
    Friend Function LoadByKey(ParamArray key As Object()) As Boolean
        Try
            Dim r As QueryResult = Comp.Run("SELECT * FROM " & CompanyClass.Q(Table) & " WHERE " & KeyWhere(0), key)
            If r.Rows.Count = 0 Then
                Comp.SetError(CompanyClass.ErrNotFound, "Aucun enregistrement correspondant trouvé (ODBC -2028)")
                Return False
            End If
            Clear()
            LoadRow(RowOf(r, 0))
            LoadedKey = key
            For Each p As PropertyInfo In LineProperties()
                Dim lines As DataLines = CType(p.GetValue(Me, Nothing), DataLines)
                If lines.Table IsNot Nothing AndAlso lines.LinkColumn IsNot Nothing Then LoadLines(lines, key, Nothing)
            Next
            AfterLoad()
            Comp.SetError(0, "")
            Return True
        Catch ex As Exception
            Comp.SetError(CompanyClass.ErrStatement, ex.Message)
            Return False
        End Try
    End Function

    Friend Overridable Sub AfterLoad()
    End Sub

    Private Function KeyWhere(firstParam As Integer) As String
        Return String.Join(" AND ", KeyColumns.Select(Function(c, i) CompanyClass.Q(c) & " = @p" & (firstParam + i).ToString))
    End Function

    Friend Shared Function RowOf(r As QueryResult, index As Integer) As Dictionary(Of String, Object)
        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To r.Names.Count - 1
            row(r.Names(i)) = r.Rows(index)(i)
        Next
        Return row
    End Function

    ''' <summary>
    ''' Reads the lines of the key (and, for nested lines, of the parent line given).
    ''' </summary>
    Private Sub LoadLines(lines As DataLines, key As Object(), parentLine As Object)
        Dim sql As String = "SELECT * FROM " & CompanyClass.Q(lines.Table) & " WHERE " & CompanyClass.Q(lines.LinkColumn) & " = @p0"
        Dim args As New List(Of Object) From {key(0)}
        If lines.ParentLineColumn IsNot Nothing Then
            sql &= " AND " & CompanyClass.Q(lines.ParentLineColumn) & " = @p1"
            args.Add(parentLine)
        End If
        If lines.LineColumn IsNot Nothing Then sql &= " ORDER BY " & CompanyClass.Q(lines.LineColumn)
        Dim r As QueryResult = Comp.Run(sql, args.ToArray())
        lines.LoadRows(Enumerable.Range(0, r.Rows.Count).Select(Function(i) RowOf(r, i)).ToList())
        Dim nested As List(Of PropertyInfo) = lines.LineProperties().ToList()
        If nested.Count = 0 OrElse r.Rows.Count = 0 Then Return
        For Each i As Integer In lines.EachLine()
            Dim lineNo As Object = RowOf(r, i)(lines.LineColumn)
            For Each p As PropertyInfo In nested
                LoadLines(CType(p.GetValue(lines, Nothing), DataLines), key, lineNo)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the lines of the key: those held replace those kept.
    ''' </summary>
    Friend Overridable Sub SaveLines(key As Object())
        For Each p As PropertyInfo In LineProperties()
            Dim lines As DataLines = CType(p.GetValue(Me, Nothing), DataLines)
            If lines.Table Is Nothing OrElse lines.LinkColumn Is Nothing Then Continue For
            DeleteLines(lines, key)
            InsertLines(lines, key, Nothing)
        Next
    End Sub

    Private Sub DeleteLines(lines As DataLines, key As Object())
        Comp.Run("DELETE FROM " & CompanyClass.Q(lines.Table) & " WHERE " & CompanyClass.Q(lines.LinkColumn) & " = @p0", key(0))
        For Each p As PropertyInfo In lines.LineProperties()
            DeleteLines(CType(p.GetValue(lines, Nothing), DataLines), key)
        Next
    End Sub

    Friend Sub InsertLines(lines As DataLines, key As Object(), parentLine As Object)
        Dim used As New HashSet(Of Integer)
        Dim nested As List(Of PropertyInfo) = lines.LineProperties().ToList()
        For Each i As Integer In lines.EachLine()
            If lines.IsBlank(lines.Snapshot()) Then Continue For
            Dim row As Dictionary(Of String, Object) = lines.RowValues()
            row(lines.LinkColumn) = key(0)
            If lines.ParentLineColumn IsNot Nothing Then row(lines.ParentLineColumn) = parentLine
            If lines.LineColumn IsNot Nothing Then
                ' A line keeps its number; a new line (or a repeated number) takes the next free one.
                Dim n As Integer = If(row.ContainsKey(lines.LineColumn) AndAlso row(lines.LineColumn) IsNot DBNull.Value, CInt(row(lines.LineColumn)), -1)
                If n < 0 OrElse used.Contains(n) Then n = If(used.Count = 0, lines.FirstLine, used.Max() + 1)
                used.Add(n)
                row(lines.LineColumn) = n
                Dim p As PropertyInfo = lines.PropertyOfColumn(lines.LineColumn)
                If p IsNot Nothing Then lines.SetLoaded(p, n)
            End If
            Insert(lines.Table, row)
            For Each p As PropertyInfo In nested
                InsertLines(CType(p.GetValue(lines, Nothing), DataLines), key, row(lines.LineColumn))
            Next
        Next
    End Sub

    Friend Sub Insert(table As String, row As Dictionary(Of String, Object))
        Dim cols As List(Of String) = Comp.TableColumns(table).Where(Function(c) row.ContainsKey(c)).ToList()
        Comp.Run("INSERT INTO " & CompanyClass.Q(table) & " (" & String.Join(", ", cols.Select(Function(c) CompanyClass.Q(c))) & ") VALUES (" &
                 String.Join(", ", cols.Select(Function(c, i) "@p" & i.ToString)) & ")", cols.Select(Function(c) row(c)).ToArray())
    End Sub

    Friend Sub UpdateRow(table As String, row As Dictionary(Of String, Object), key As Object())
        Dim cols As List(Of String) = Comp.TableColumns(table).Where(Function(c) row.ContainsKey(c) AndAlso Not KeyColumns.Contains(c, StringComparer.OrdinalIgnoreCase)).ToList()
        If cols.Count = 0 Then Return
        Dim args As New List(Of Object)(cols.Select(Function(c) row(c)))
        args.AddRange(key)
        Comp.Run("UPDATE " & CompanyClass.Q(table) & " SET " & String.Join(", ", cols.Select(Function(c, i) CompanyClass.Q(c) & " = @p" & i.ToString)) &
                 " WHERE " & KeyWhere(cols.Count), args.ToArray())
    End Sub

    ''' <summary>
    ''' The key of the values held (the key columns' values).
    ''' </summary>
    Friend Function CurrentKey() As Object()
        Dim row As Dictionary(Of String, Object) = RowValues()
        Return KeyColumns.Select(Function(c) row(c)).ToArray()
    End Function

    ''' <summary>
    ''' Checks what the DI API checks before saving; gives the error message, or Nothing.
    ''' </summary>
    Friend Overridable Function Check() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Before the row of a new object is written (numbering, fixed values...).
    ''' </summary>
    Friend Overridable Sub BeforeAdd()
        If AutoKey Then
            Dim p As PropertyInfo = PropertyOfColumn(KeyColumns(0))
            Dim n As Integer = CInt(If(Comp.Scalar("SELECT COALESCE(MAX(" & CompanyClass.Q(KeyColumns(0)) & "), 0) + 1 FROM " & CompanyClass.Q(Table)), 1))
            SetLoaded(p, n)
        End If
    End Sub

    ''' <summary>
    ''' Writes a new object; 0, or the DI error code (GetLastError tells why).
    ''' </summary>
    Friend Function AddObject() As Integer
        Try
            Dim msg As String = Check()
            If msg IsNot Nothing Then Return Comp.SetError(CompanyClass.ErrGeneral, msg)
            Comp.Locked(Function()
                            BeforeAdd()
                            Dim key As Object() = CurrentKey()
                            If KeyColumns.Length > 0 AndAlso Comp.Run("SELECT 1 FROM " & CompanyClass.Q(Table) & " WHERE " & KeyWhere(0), key).Rows.Count > 0 Then
                                Throw New DuplicateKeyException("Cette entrée existe déjà dans les tables suivantes (ODBC -2035) : " & Table & " " & String.Join(", ", key))
                            End If
                            Insert(Table, RowValues())
                            SaveLines(key)
                            LoadedKey = key
                            Return True
                        End Function)
            Comp.SetNewObjectKey(String.Join(vbTab, LoadedKey.Select(Function(k) Convert.ToString(k))))
            Return Comp.SetError(0, "")
        Catch ex As DuplicateKeyException
            Return Comp.SetError(-2035, ex.Message)
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    Private Class DuplicateKeyException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Writes the object read by GetByKey (or, without GetByKey, the row of its key).
    ''' </summary>
    Friend Function UpdateObject() As Integer
        Try
            Dim msg As String = Check()
            If msg IsNot Nothing Then Return Comp.SetError(CompanyClass.ErrGeneral, msg)
            Dim key As Object() = If(LoadedKey, CurrentKey())
            Comp.Locked(Function()
                            If Comp.Run("SELECT 1 FROM " & CompanyClass.Q(Table) & " WHERE " & KeyWhere(0), key).Rows.Count = 0 Then
                                Throw New KeyNotFoundException()
                            End If
                            UpdateRow(Table, RowValues(), key)
                            SaveLines(key)
                            Return True
                        End Function)
            LoadedKey = key
            Return Comp.SetError(0, "")
        Catch ex As KeyNotFoundException
            Return Comp.SetError(CompanyClass.ErrNotFound, "Aucun enregistrement correspondant trouvé (ODBC -2028)")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    Friend Function RemoveObject() As Integer
        Try
            Dim key As Object() = If(LoadedKey, CurrentKey())
            Comp.Locked(Function()
                            For Each p As PropertyInfo In LineProperties()
                                Dim lines As DataLines = CType(p.GetValue(Me, Nothing), DataLines)
                                If lines.Table IsNot Nothing AndAlso lines.LinkColumn IsNot Nothing Then DeleteLines(lines, key)
                            Next
                            Comp.Run("DELETE FROM " & CompanyClass.Q(Table) & " WHERE " & KeyWhere(0), key)
                            Return True
                        End Function)
            LoadedKey = Nothing
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function
#End Region

#Region "XML"
    Friend Function GetXml() As String
        Dim sb As New System.Text.StringBuilder
        Using x As Xml.XmlWriter = Xml.XmlWriter.Create(sb, New Xml.XmlWriterSettings With {.OmitXmlDeclaration = True})
            x.WriteStartElement("BOM")
            x.WriteStartElement("BO")
            x.WriteStartElement("AdmInfo")
            x.WriteElementString("Object", CInt(ObjectType).ToString)
            x.WriteEndElement()
            x.WriteStartElement(XmlName)
            WriteXmlRow(x)
            x.WriteEndElement()
            For Each p As PropertyInfo In LineProperties()
                WriteLinesXml(x, CType(p.GetValue(Me, Nothing), DataLines))
            Next
            x.WriteEndElement()
            x.WriteEndElement()
        End Using
        Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & sb.ToString()
    End Function

    ''' <summary>
    ''' Lines, then the lines of their lines: those are written at the same level, each row naming
    ''' its line (as LineNumber / BaseLineNumber do in the DI XML).
    ''' </summary>
    Private Sub WriteLinesXml(x As Xml.XmlWriter, lines As DataLines)
        lines.WriteXml(x)
        For Each p As PropertyInfo In lines.LineProperties()
            Dim nested As DataLines = CType(p.GetValue(lines, Nothing), DataLines)
            x.WriteStartElement(nested.XmlName)
            For Each i As Integer In lines.EachLine()
                For Each j As Integer In nested.EachLine()
                    If nested.IsBlank(nested.Snapshot()) Then Continue For
                    nested.SetParentLine(lines, i)
                    nested.WriteXmlRow(x)
                Next
            Next
            x.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' Takes the values of a BO element (those it leaves out keep theirs; a line collection it
    ''' gives replaces the lines held).
    ''' </summary>
    Friend Sub ReadXmlNode(bo As Xml.XmlNode)
        Dim row As Xml.XmlNode = bo.SelectSingleNode(XmlName & "/row")
        If row IsNot Nothing Then ReadXmlRow(row)
        For Each p As PropertyInfo In LineProperties()
            Dim lines As DataLines = CType(p.GetValue(Me, Nothing), DataLines)
            Dim node As Xml.XmlNode = bo.SelectSingleNode(lines.XmlName)
            If node Is Nothing Then Continue For
            lines.ReadXml(node.SelectNodes("row").Cast(Of Xml.XmlNode)())
            For Each np As PropertyInfo In lines.LineProperties()
                Dim nested As DataLines = CType(np.GetValue(lines, Nothing), DataLines)
                Dim nestedNode As Xml.XmlNode = bo.SelectSingleNode(nested.XmlName)
                If nestedNode Is Nothing Then Continue For
                For Each i As Integer In lines.EachLine()
                    nested.ReadXml(nestedNode.SelectNodes("row").Cast(Of Xml.XmlNode).Where(Function(n) nested.RowIsOfLine(n, lines, i)).ToList())
                Next
            Next
        Next
    End Sub

    Friend Function ReadXmlFrom(xmlOrFile As String, index As Integer) As Boolean
        ReadXmlNode(Comp.LoadXml(xmlOrFile).SelectNodes("/BOM/BO")(index))
        Return True
    End Function

    ''' <summary>
    ''' Reads the object the XML names (by its key) and writes it with the values the XML gives.
    ''' </summary>
    Friend Function UpdateFromXmlText(xml As String) As Integer
        Try
            Dim bo As Xml.XmlNode = Comp.LoadXml(xml).SelectSingleNode("/BOM/BO")
            Dim row As Xml.XmlNode = bo.SelectSingleNode(XmlName & "/row")
            Dim key As Object() = KeyColumns.Select(Function(c) FromText(row.SelectSingleNode(PropertyOfColumn(c).Name).InnerText, PropertyOfColumn(c).PropertyType)).ToArray()
            If Not LoadByKey(key) Then Return Comp.GetLastErrorCode()
            ReadXmlNode(bo)
            Return UpdateObject()
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrGeneral, ex.Message)
        End Try
    End Function

    Friend Sub SaveXmlTo(ByRef fileName As String)
        If Comp.XMLAsString Then
            fileName = GetXml()
        Else
            IO.File.WriteAllText(fileName, GetXml(), System.Text.Encoding.Unicode)
        End If
    End Sub
#End Region

End Class

Public Interface IDataBrowser
    Function ReadXml(ByVal FileName As String, ByVal Index As Integer) As Boolean
End Interface

Public Interface DataBrowser
    Inherits IDataBrowser
End Interface

''' <summary>
''' The Browser of a business object: ReadXml sets the object from an XML.
''' </summary>
Public Class DataBrowserClass
    Inherits ComObject
    Implements DataBrowser

    Private ReadOnly Owner As BusinessObject

    Friend Sub New(owner As BusinessObject)
        Me.Owner = owner
    End Sub

    Public Function ReadXml(ByVal FileName As String, ByVal Index As Integer) As Boolean Implements IDataBrowser.ReadXml
        Return Owner.ReadXmlFrom(FileName, Index)
    End Function
End Class
