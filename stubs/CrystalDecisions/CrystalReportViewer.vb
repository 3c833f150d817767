' Stand-in of the Crystal Reports viewer control (CrystalDecisions.Windows.Forms.CrystalReportViewer):
' a read-only text box showing what its report holds (ReportDocument.TextLines). Like the viewer, it first asks
' for the values of the report's parameters that have none, and shows an error in place of the report.
Imports CrystalDecisions.CrystalReports.Engine

Namespace Windows.Forms

    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.TextBox

        Private _reportSource As Object

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            WordWrap = False
            ScrollBars = System.Windows.Forms.ScrollBars.Both
            Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9)
        End Sub

        ''' <summary>The ReportDocument shown</summary>
        Public Property ReportSource As Object
            Get
                Return _reportSource
            End Get
            Set(value As Object)
                _reportSource = value
                Dim report As ReportDocument = CType(value, ReportDocument)
                For Each field As CrystalDecisions.Shared.ParameterField In report.ParameterFields
                    If field.ReportName = "" AndAlso Not field.HasCurrentValue Then
                        Dim sValue As String = Microsoft.VisualBasic.Interaction.InputBox(field.Name & " :", "Enter Values")
                        If sValue <> "" Then report.SetParameterValue(field.Name, sValue)
                    End If
                Next
                Try
                    Text = String.Join(vbCrLf, report.TextLines())
                Catch ex As Exception
                    Text = ex.Message
                End Try
                [Select](0, 0)
            End Set
        End Property
    End Class

End Namespace
