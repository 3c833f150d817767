' Stand-in of the Crystal Reports export formats (CrystalDecisions engine): writes what the report shows
' (ReportDocument.TextLines / Sections) as a plain file of each format ExportToDisk is asked for.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Namespace CrystalReports.Engine

    Friend Module ReportExport

        ''' <summary>PDF 1.4, one page (A4, Courier 9) per page of lines</summary>
        Sub WritePdf(fileName As String, pages As List(Of List(Of String)))
            Dim enc As Encoding = Encoding.GetEncoding(1252)
            Dim objects As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" & String.Join(" ", pages.Select(Function(p, i) (4 + 2 * i) & " 0 R")) & "] /Count " & pages.Count & " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>"}
            For i As Integer = 0 To pages.Count - 1
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
                ' Unlike the Crystal engine, which draws the report design with its fonts,
                ' positions and graphics, this stub writes each text line in Courier 9 with
                ' 11-point spacing from the point 40,800 of an A4 page, so the PDF carries the
                ' text alone.
                Dim content As New StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td" & vbLf)
                For Each line As String In pages(i)
                    content.Append("(" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                content.Append("ET")
                objects.Add("<< /Length " & enc.GetByteCount(content.ToString()) & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
            Next
            Using out As New MemoryStream
                Dim write = Sub(s As String)
                                Dim bytes As Byte() = enc.GetBytes(s)
                                out.Write(bytes, 0, bytes.Length)
                            End Sub
                Dim offsets As New List(Of Long)
                write("%PDF-1.4" & vbLf)
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(out.Position)
                    write((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref As Long = out.Position
                write("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                offsets.ForEach(Sub(o) write(o.ToString("D10") & " 00000 n " & vbLf))
                write("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                File.WriteAllBytes(fileName, out.ToArray())
            End Using
        End Sub

        ''' <summary>RTF text in Courier New (also the Word export: Word reads RTF)</summary>
        Sub WriteRtf(fileName As String, lines As List(Of String))
            Dim rtf As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0\fmodern Courier New;}}\f0\fs18" & vbCrLf)
            For Each line As String In lines
                For Each c As Char In line
                    Select Case c
                        Case "\"c, "{"c, "}"c : rtf.Append("\" & c)
                        Case ChrW(32) To ChrW(126) : rtf.Append(c)
                        Case Else : rtf.Append("\u" & CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0)) & "?")
                    End Select
                Next
                rtf.Append("\par" & vbCrLf)
            Next
            rtf.Append("}")
            File.WriteAllText(fileName, rtf.ToString(), Encoding.ASCII)
        End Sub

        ''' <summary>HTML 4.01 or 3.2: title, parameters and one table per report part; the page's HTML, HEAD and
        ''' BODY tags in capitals, the form its callers look for (clsExport puts its refresh tag before "</HEAD>")</summary>
        Sub WriteHtml(fileName As String, sections As List(Of Section), html40 As Boolean)
            Dim html As New StringBuilder(If(html40, "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"">", "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 3.2 Final//EN"">") & vbCrLf)
            html.AppendLine("<HTML>" & vbCrLf & "<HEAD><META HTTP-EQUIV=""Content-Type"" CONTENT=""text/html; charset=utf-8""><TITLE>" & WebUtility.HtmlEncode(sections(0).Title) & "</TITLE></HEAD>" & vbCrLf & "<BODY>")
            For Each s As Section In sections
                html.AppendLine("<h2>" & WebUtility.HtmlEncode(s.Title) & "</h2>")
                For Each p As String() In s.Params
                    html.AppendLine("<p>" & WebUtility.HtmlEncode(p(0)) & " : " & WebUtility.HtmlEncode(p(1)) & "</p>")
                Next
                If s.Data.Columns.Count = 0 Then Continue For
                html.AppendLine("<table border=""1"">")
                html.AppendLine("<tr>" & String.Concat(s.Data.Columns.Cast(Of DataColumn).Select(Function(c) "<th>" & WebUtility.HtmlEncode(c.ColumnName) & "</th>")) & "</tr>")
                For Each row As DataRow In s.Data.Rows
                    html.AppendLine("<tr>" & String.Concat(row.ItemArray.Select(Function(v) "<td>" & WebUtility.HtmlEncode(ReportDocument.Show(v)) & "</td>")) & "</tr>")
                Next
                html.AppendLine("</table>")
            Next
            html.AppendLine("</BODY>" & vbCrLf & "</HTML>")
            File.WriteAllText(fileName, html.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>Excel XML spreadsheet: title, parameters, column names and rows of each report part, one row each</summary>
        Sub WriteExcel(fileName As String, sections As List(Of Section))
            ' ExportFormatType.Excel makes Crystal Reports write a binary .xls workbook, whereas
            ' this stub writes an XML Spreadsheet document, which Excel opens but which is a
            ' different file format from the one the library produces.
            Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
            Using xml As XmlWriter = XmlWriter.Create(fileName, New XmlWriterSettings With {.Indent = True})
                xml.WriteStartDocument()
                xml.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
                xml.WriteStartElement("Workbook", ss)
                xml.WriteAttributeString("xmlns", "ss", Nothing, ss)
                xml.WriteStartElement("Worksheet", ss)
                xml.WriteAttributeString("Name", ss, "Report")
                xml.WriteStartElement("Table", ss)
                Dim writeRow = Sub(values As IEnumerable(Of Object))
                                   xml.WriteStartElement("Row", ss)
                                   For Each v As Object In values
                                       xml.WriteStartElement("Cell", ss)
                                       xml.WriteStartElement("Data", ss)
                                       Dim number As Boolean = TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short
                                       xml.WriteAttributeString("Type", ss, If(number, "Number", "String"))
                                       xml.WriteString(If(number, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), ReportDocument.Show(v)))
                                       xml.WriteEndElement()
                                       xml.WriteEndElement()
                                   Next
                                   xml.WriteEndElement()
                               End Sub
                For Each s As Section In sections
                    writeRow({s.Title})
                    For Each p As String() In s.Params
                        writeRow(p)
                    Next
                    If s.Data.Columns.Count = 0 Then Continue For
                    writeRow(s.Data.Columns.Cast(Of DataColumn).Select(Function(c) CObj(c.ColumnName)))
                    For Each row As DataRow In s.Data.Rows
                        writeRow(row.ItemArray)
                    Next
                Next
                xml.WriteEndDocument()
            End Using
        End Sub

        ''' <summary>CSV (";" separated): the rows of the main part, under their column names</summary>
        Sub WriteCsv(fileName As String, sections As List(Of Section))
            Dim csv As New StringBuilder
            Dim quote = Function(v As Object) """" & ReportDocument.Show(v).Replace("""", """""") & """"
            csv.AppendLine(String.Join(";", sections(0).Data.Columns.Cast(Of DataColumn).Select(Function(c) quote(c.ColumnName))))
            For Each row As DataRow In sections(0).Data.Rows
                csv.AppendLine(String.Join(";", row.ItemArray.Select(quote)))
            Next
            File.WriteAllText(fileName, csv.ToString(), New UTF8Encoding(True))
        End Sub

        ''' <summary>Excel workbook (.xlsx): one sheet, the same rows as WriteExcel, as inline strings</summary>
        Sub WriteWorkbook(fileName As String, sections As List(Of Section))
            Dim rows As New List(Of IEnumerable(Of Object))
            For Each s As Section In sections
                rows.Add({s.Title})
                rows.AddRange(s.Params)
                If s.Data.Columns.Count = 0 Then Continue For
                rows.Add(s.Data.Columns.Cast(Of DataColumn).Select(Function(c) CObj(c.ColumnName)))
                rows.AddRange(s.Data.Rows.Cast(Of DataRow).Select(Function(r) CType(r.ItemArray, IEnumerable(Of Object))))
            Next
            Dim sheet As New StringBuilder("<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
            For Each r As IEnumerable(Of Object) In rows
                ' Every cell, numbers included, is written as an inline string, whereas the
                ' Crystal workbook export keeps numeric fields as numeric cells.
                sheet.Append("<row>" & String.Concat(r.Select(Function(v) "<c t=""inlineStr""><is><t>" & WebUtility.HtmlEncode(ReportDocument.Show(v)) & "</t></is></c>")) & "</row>")
            Next
            sheet.Append("</sheetData></worksheet>")
            Const rel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            Dim parts As New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                {"_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""" & rel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                {"xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""" & rel & """><sheets><sheet name=""Report"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""" & rel & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/worksheets/sheet1.xml", sheet.ToString()}}
            If File.Exists(fileName) Then File.Delete(fileName)
            Using zip As Compression.ZipArchive = Compression.ZipFile.Open(fileName, Compression.ZipArchiveMode.Create)
                For Each part As KeyValuePair(Of String, String) In parts
                    Using w As New StreamWriter(zip.CreateEntry(part.Key).Open(), New UTF8Encoding(False))
                        w.Write(part.Value)
                    End Using
                Next
            End Using
        End Sub

    End Module

End Namespace
