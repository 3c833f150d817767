' Stand-in of the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine): loads a report file, gives
' its parameters and connections, runs its query and exports, prints or shows what the report holds.
'
' A report file of this stand-in is a plain text file (UTF-8), one "Key=Value" per line; blank lines and lines
' starting with ";" are ignored:
'   Title=<title of the report>
'   Connection=<server>|<database>|<user>          the connection saved in the report (optional)
'   Param=<name>|<String, Number, Date or DateTime>[|Optional]     one line per parameter
'   Query=<SQL>          optional; several Query lines make one query, one line each; {?name} stands for the
'                        value of parameter "name" (NULL for an optional parameter left without value)
' then any number of subreports, each opened by a line "[Subreport <name>]" and followed by its own Title,
' Connection, Param and Query lines. In a subreport, {?name} takes the subreport's own parameter value, else the
' value of the main report's parameter of that name (linked subreport).
'
' The query runs when rows are counted or the report is exported, printed or shown, on the connection as the
' logon left it, through HanaOnPostgres.OpenConnection (the PostgreSQL replacement of the HANA server): host =
' SERVERNODE= of the server or of the "Connection String" logon property, else the server's first part (a
' "tenant@" before it and a ":port" after it are left out); schema = DATABASE= of those, else the database name;
' user and password of the logon, or the operating system user without password for integrated security.
' Rows.Count is the number of rows the main report's query returns (0 without query).
' Exports: PDF (Courier text), RTF and Word (RTF text), HTML 3.2 / 4.0 (tables), Excel (XML spreadsheet).
' PrintToPrinter writes what would be printed (printer, copies, pages, content) into a text file of the folder
' named by the environment variable CRYSTAL_SPOOL_DIR (default: <temp folder>/CrystalSpool).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports CrystalDecisions.Shared
Imports Npgsql
Imports NpgsqlTypes

Namespace CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Private Const LinesPerPage As Integer = 68
        Private _fileName As String = ""
        Private _tempCopy As String = ""
        Private _name As String = ""
        Private _parent As ReportDocument
        Private ReadOnly _params As New List(Of ParameterField)
        Private ReadOnly _connection As New ConnectionInfo
        Private _query As String = ""

        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property Subreports As New List(Of ReportDocument)
        Public ReadOnly Property Rows As Rows

        Public Sub New()
            Rows = New Rows(Me)
        End Sub

        ''' <summary>"" for the main report, else the subreport's name</summary>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return _fileName
            End Get
        End Property

        ''' <summary>Parameters of the report, then those of its subreports</summary>
        Public ReadOnly Property ParameterFields As ParameterFields
            Get
                Dim fields As New ParameterFields
                fields.AddRange(_params)
                For Each subreport As ReportDocument In Subreports
                    fields.AddRange(subreport._params)
                Next
                Return fields
            End Get
        End Property

        ''' <summary>The report's connection when it has a query</summary>
        Public ReadOnly Property DataSourceConnections As List(Of IConnectionInfo)
            Get
                Dim connections As New List(Of IConnectionInfo)
                If _query <> "" Then connections.Add(_connection)
                Return connections
            End Get
        End Property

        ''' <summary>The report's query is its one table, "Command", on the report's connection</summary>
        Public ReadOnly Property Database As Database
            Get
                Dim db As New Database
                If _query <> "" Then db.Tables.Add(New Table With {.LogOnInfo = New TableLogOnInfo With {.ConnectionInfo = _connection}})
                Return db
            End Get
        End Property

        Public Sub Load(filename As String, openMethod As OpenReportMethod)
            ' OpenReportByTempCopy: the file read is a copy, removed by Close
            _tempCopy = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & Path.GetExtension(filename))
            File.Copy(filename, _tempCopy)
            _fileName = filename
            Dim current As ReportDocument = Me
            For Each line As String In File.ReadAllLines(_tempCopy)
                Dim text As String = line.Trim()
                If text = "" OrElse text.StartsWith(";") Then Continue For
                If text.StartsWith("[Subreport ", StringComparison.OrdinalIgnoreCase) AndAlso text.EndsWith("]") Then
                    current = New ReportDocument With {._name = text.Substring(11, text.Length - 12).Trim(), ._parent = Me, ._fileName = filename}
                    Subreports.Add(current)
                    Continue For
                End If
                Dim pos As Integer = text.IndexOf("="c)
                If pos < 1 Then Throw New Exception("Invalid report file " & filename & ": " & line)
                Dim value As String = text.Substring(pos + 1).Trim()
                Dim parts As String() = value.Split("|"c)
                Select Case text.Substring(0, pos).Trim().ToUpperInvariant()
                    Case "TITLE"
                        current.SummaryInfo.ReportTitle = value
                    Case "CONNECTION"
                        current._connection.SetConnection(parts(0).Trim(), If(parts.Length > 1, parts(1).Trim(), ""), If(parts.Length > 2, parts(2).Trim(), ""), "")
                    Case "PARAM"
                        current._params.Add(New ParameterField With {.Name = parts(0).Trim(), .ReportName = current._name,
                            .ParameterValueType = [Enum].Parse(GetType(ParameterValueKind), parts(1).Trim() & "Parameter", True),
                            .IsOptionalPrompt = parts.Length > 2 AndAlso parts(2).Trim().Equals("Optional", StringComparison.OrdinalIgnoreCase)})
                    Case "QUERY"
                        current._query &= If(current._query = "", "", vbLf) & value
                    Case Else
                        Throw New Exception("Invalid report file " & filename & ": " & line)
                End Select
            Next
        End Sub

        ''' <summary>Gives a value to a parameter of this report, converted to the parameter's type</summary>
        Public Sub SetParameterValue(name As String, value As Object)
            Dim field As ParameterField = _params.Find(Function(f) f.Name = name)
            If field Is Nothing Then Throw New Exception("Invalid parameter field name: " & name)
            Dim typed As Object
            Select Case field.ParameterValueType
                Case ParameterValueKind.NumberParameter
                    typed = Convert.ToDecimal(value)
                Case ParameterValueKind.DateParameter
                    typed = Convert.ToDateTime(value).Date
                Case ParameterValueKind.DateTimeParameter
                    typed = Convert.ToDateTime(value)
                Case Else
                    typed = Convert.ToString(value)
            End Select
            field.CurrentValues.Clear()
            field.CurrentValues.Add(typed)
            field.CurrentValues.IsNoValue = False
            field.HasCurrentValue = True
        End Sub

        Public Sub SetDatabaseLogon(user As String, password As String, server As String, database As String)
            _connection.UserID = user
            _connection.Password = password
            If server <> "" Then _connection.ServerName = server
            If database <> "" Then _connection.DatabaseName = database
        End Sub

        Private Function FindParam(name As String) As ParameterField
            Dim field As ParameterField = _params.Find(Function(f) f.Name = name)
            If field Is Nothing AndAlso _parent IsNot Nothing Then field = _parent.FindParam(name)
            If field Is Nothing Then Throw New Exception("Invalid parameter field name: " & name)
            Return field
        End Function

        ''' <summary>Value of a parameter: its own, else (subreport) the main report's one, else NULL when optional</summary>
        Private Function ValueOf(name As String) As Object
            Dim field As ParameterField = _params.Find(Function(f) f.Name = name)
            If field IsNot Nothing AndAlso field.HasCurrentValue AndAlso field.CurrentValues.Count > 0 Then Return field.CurrentValues(0)
            If _parent IsNot Nothing AndAlso _parent._params.Exists(Function(f) f.Name = name) Then Return _parent.ValueOf(name)
            If FindParam(name).IsOptionalPrompt Then Return DBNull.Value
            Throw New Exception("Missing parameter values.")
        End Function

        ''' <summary>Rows of the report's query for the current parameter values and logon (none without query)</summary>
        Friend Function FetchData() As DataTable
            Dim data As New DataTable
            If _query = "" Then Return data
            Using cn As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand("", cn)
                Dim names As New Dictionary(Of String, String)
                cmd.CommandText = Regex.Replace(_query, "\{\?([^}]+)\}",
                    Function(m)
                        Dim name As String = m.Groups(1).Value
                        If Not names.ContainsKey(name) Then
                            names(name) = "@p" & names.Count
                            Dim dbType As NpgsqlDbType = NpgsqlDbType.Text
                            Select Case FindParam(name).ParameterValueType
                                Case ParameterValueKind.NumberParameter : dbType = NpgsqlDbType.Numeric
                                Case ParameterValueKind.DateParameter : dbType = NpgsqlDbType.Date
                                Case ParameterValueKind.DateTimeParameter : dbType = NpgsqlDbType.Timestamp
                            End Select
                            cmd.Parameters.Add(New NpgsqlParameter(names(name), dbType) With {.Value = ValueOf(name)})
                        End If
                        Return names(name)
                    End Function)
                Using adapter As New NpgsqlDataAdapter(cmd)
                    adapter.Fill(data)
                End Using
            End Using
            Return data
        End Function

        Private Function OpenConnection() As NpgsqlConnection
            Dim keys As Dictionary(Of String, String) = Pairs(_connection.ServerName)
            If _connection.LogonProperties.ContainsKey("Connection String") Then
                For Each pair In Pairs(CStr(_connection.LogonProperties("Connection String")))
                    keys(pair.Key) = pair.Value
                Next
            End If
            Dim host As String = ""
            For Each key As String In {"SERVERNODE", "SERVER", ""}
                If host = "" AndAlso keys.ContainsKey(key) Then host = keys(key)
            Next
            host = host.Substring(host.IndexOf("@"c) + 1)
            Dim schema As String = If(keys.ContainsKey("DATABASE"), keys("DATABASE"), _connection.DatabaseName)
            If _connection.IntegratedSecurity Then Return ADODB.HanaOnPostgres.OpenConnection(host, Environment.UserName, "", schema)
            Return ADODB.HanaOnPostgres.OpenConnection(host, _connection.UserID, _connection.Password, schema)
        End Function

        ''' <summary>"KEY=value;..." pairs; a part without "=" is kept under the key ""</summary>
        Private Shared Function Pairs(text As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part As String In text.Split(";"c)
                Dim pos As Integer = part.IndexOf("="c)
                If pos >= 0 Then
                    result(part.Substring(0, pos).Trim()) = part.Substring(pos + 1).Trim()
                ElseIf part.Trim() <> "" AndAlso Not result.ContainsKey("") Then
                    result("") = part.Trim()
                End If
            Next
            Return result
        End Function

        ''' <summary>What the report shows: the main report then each subreport</summary>
        Friend Function Sections() As List(Of Section)
            Dim result As New List(Of Section)
            For Each part As ReportDocument In {Me}.Concat(Subreports)
                Dim s As New Section With {.Title = part.SummaryInfo.ReportTitle, .Data = part.FetchData()}
                If s.Title = "" Then s.Title = If(part._name = "", Path.GetFileNameWithoutExtension(_fileName), part._name)
                For Each field As ParameterField In part._params
                    s.Params.Add({field.Name, Show(part.ValueOf(field.Name))})
                Next
                result.Add(s)
            Next
            Return result
        End Function

        Friend Shared Function Show(value As Object) As String
            If TypeOf value Is Date AndAlso CDate(value).TimeOfDay = TimeSpan.Zero Then Return CDate(value).ToShortDateString()
            Return Convert.ToString(value)
        End Function

        ''' <summary>The report as text lines: title, "parameter : value", then the rows in columns</summary>
        Friend Function TextLines() As List(Of String)
            Dim lines As New List(Of String)
            For Each s As Section In Sections()
                If lines.Count > 0 Then lines.Add("")
                lines.Add(s.Title)
                For Each p As String() In s.Params
                    lines.Add(p(0) & " : " & p(1))
                Next
                If s.Data.Columns.Count = 0 Then Continue For
                Dim widths(s.Data.Columns.Count - 1) As Integer
                For i As Integer = 0 To widths.Length - 1
                    widths(i) = s.Data.Columns(i).ColumnName.Length
                    For Each row As DataRow In s.Data.Rows
                        widths(i) = Math.Max(widths(i), Show(row(i)).Length)
                    Next
                Next
                lines.Add("")
                lines.Add(String.Join(" | ", s.Data.Columns.Cast(Of DataColumn).Select(Function(c, i) c.ColumnName.PadRight(widths(i)))))
                lines.Add(String.Join("-+-", widths.Select(Function(w) New String("-"c, w))))
                For Each row As DataRow In s.Data.Rows
                    lines.Add(String.Join(" | ", row.ItemArray.Select(Function(v, i) Show(v).PadRight(widths(i)))))
                Next
            Next
            Return lines
        End Function

        Private Shared Function Paginate(lines As List(Of String)) As List(Of List(Of String))
            Dim pages As New List(Of List(Of String))
            For i As Integer = 0 To lines.Count - 1 Step LinesPerPage
                pages.Add(lines.GetRange(i, Math.Min(LinesPerPage, lines.Count - i)))
            Next
            Return pages
        End Function

        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            Select Case formatType
                Case ExportFormatType.PortableDocFormat
                    ReportExport.WritePdf(fileName, Paginate(TextLines()))
                Case ExportFormatType.RichText, ExportFormatType.WordForWindows
                    ReportExport.WriteRtf(fileName, TextLines())
                Case ExportFormatType.HTML32, ExportFormatType.HTML40
                    ReportExport.WriteHtml(fileName, Sections(), formatType = ExportFormatType.HTML40)
                Case ExportFormatType.Excel
                    ReportExport.WriteExcel(fileName, Sections())
                Case ExportFormatType.ExcelWorkbook
                    ReportExport.WriteWorkbook(fileName, Sections())
                Case ExportFormatType.CharacterSeparatedValues
                    ReportExport.WriteCsv(fileName, Sections())
            End Select
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Dim folder As String = Environment.GetEnvironmentVariable("CRYSTAL_SPOOL_DIR")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "CrystalSpool")
            Directory.CreateDirectory(folder)
            Dim pages As List(Of List(Of String)) = Paginate(TextLines())
            Dim first As Integer = If(startPageN > 0, startPageN, 1)
            Dim last As Integer = If(endPageN > 0, Math.Min(endPageN, pages.Count), pages.Count)
            Dim text As New StringBuilder
            text.AppendLine("Printer: " & If(PrintOptions.PrinterName = "", "(default printer)", PrintOptions.PrinterName))
            text.AppendLine("Copies: " & nCopies & If(collated, " (collated)", ""))
            text.AppendLine("Pages: " & first & "-" & last & " of " & pages.Count)
            For p As Integer = first To last
                text.AppendLine("--- page " & p & " ---")
                pages(p - 1).ForEach(Sub(l) text.AppendLine(l))
            Next
            Dim title As String = String.Concat(Sections()(0).Title.Split(Path.GetInvalidFileNameChars()))
            File.WriteAllText(Path.Combine(folder, Date.Now.ToString("yyyyMMdd_HHmmss_fff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 6) & "_" & title & ".txt"), text.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>Removes the temporary copy read at load</summary>
        Public Sub Close()
            If _tempCopy <> "" AndAlso File.Exists(_tempCopy) Then File.Delete(_tempCopy)
            _tempCopy = ""
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Friend Class Section
        Public Title As String
        Public ReadOnly Params As New List(Of String())
        Public Data As DataTable
    End Class

    Public Class Rows
        Private ReadOnly _report As ReportDocument
        Private _data As DataTable

        Friend Sub New(report As ReportDocument)
            _report = report
        End Sub

        ''' <summary>Runs the report's query again</summary>
        Public Sub Refresh()
            _data = _report.FetchData()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                If _data Is Nothing Then Refresh()
                Return _data.Rows.Count
            End Get
        End Property
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class PrintOptions
        ''' <summary>"" for the default printer</summary>
        Public Property PrinterName As String = ""
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    Public Class Table
        Public Property LogOnInfo As TableLogOnInfo
    End Class

End Namespace
