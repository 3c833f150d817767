''' <summary>
''' Collects an SQL login and password. The caller may preset Login and Pass, which Load copies into
''' the text boxes, then reads them back after an OK result. Cancelling clears both.
''' </summary>
Public Class AskSqlCon

    Public Login As String
    Public Pass As String

    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click
        Login = tSQLLogin.Text
        Pass = tSqlPass.Text

        ' If either field is empty, the dialog stays open with an error, so OK is returned only
        ' when both are filled.
        If Login = "" Or Pass = "" Then
            MsgBox("Les informations de connexions ne sont pas complètes", MsgBoxStyle.Critical)
        Else
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub AskSqlCon_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        tSQLLogin.Text = Login
        tSqlPass.Text = Pass

    End Sub

    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Login = ""
        Pass = ""
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
