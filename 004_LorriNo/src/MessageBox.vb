''' <summary>
''' Displays a message and title in a modal dialog that opens from its own constructor and closes
''' with an OK result.
''' </summary>
Public Class MessageBox
    Sub New(ByVal pMessage As String, ByVal pTitre As String)
        Me.InitializeComponent()
        Me.TextBox1.Text = pMessage
        Me.Text = pTitre
        ' New returns only after the dialog has closed.
        Me.ShowDialog()
    End Sub

    Private Sub bOk_Click(sender As Object, e As EventArgs) Handles bOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Activate()
    End Sub
End Class
