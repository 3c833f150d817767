' Stand-in of the Crystal Reports viewer control (CrystalDecisions.Windows.Forms.CrystalReportViewer):
' a read-only text box showing what its report holds (ReportDocument.TextLines).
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
                Text = String.Join(vbCrLf, CType(value, ReportDocument).TextLines())
                [Select](0, 0)
            End Set
        End Property
    End Class

End Namespace
