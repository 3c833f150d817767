''' <summary>
''' Dialog for the settings of a second database connection. A checkbox enables four fields, a
''' button tests a connection built from them, and DialogResult tells the caller whether the user
''' confirmed (OK) or left (Abort).
''' </summary>
Public Class frmReadingParams

    Private Sub frmReadingParams_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Closing from the window frame leaves None, and turning it into Abort makes that the same
        ' as the cancel button for the caller.
        If Me.DialogResult = DialogResult.None Then Me.DialogResult = DialogResult.Abort

    End Sub

    Sub New()

        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()
        Me.DialogResult = DialogResult.None
        ' TopMost at construction brings the window above others when it is shown, and Load clears
        ' it after taking focus.
        Me.TopMost = True

    End Sub

    Private Sub bTester2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTester2.Click
        Dim ConnStr As String
        ' The server node is written as host:port, and the database name comes from
        ' SBOTools.SBOcomp.CompanyDB, not from this form.
        ConnStr = "DRIVER={HDBODBC32};" & _
               "UID=" & tSQLLogin2.Text & ";" & _
               "PWD=" & tSQLPassword2.Text & ";" & _
               "SERVERNODE=" & tSQLServer2.Text & ":" & tPort.Text & ";" & _
               "DATABASE=" & SBOTools.SBOcomp.CompanyDB
        Try
            Dim oRs As New ADODB.Connection
            oRs.ConnectionString = ConnStr
            oRs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Open is the actual test: any failure jumps to the catch, which shows its message.
            oRs.Open()
            Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            MsgBox("Connexion réussie", MsgBoxStyle.Information, Me.Text)
        Catch ex As System.Exception
            MsgBox("Echec du test de connexion : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub


    Private Sub bEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bEnd.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub

    Private Sub chReadingActive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cReadingActive.CheckedChanged
        ' The connection fields can be edited only while the checkbox is ticked.
        tSQLServer2.Enabled = cReadingActive.Checked
        tPort.Enabled = cReadingActive.Checked
        tSQLLogin2.Enabled = cReadingActive.Checked
        tSQLPassword2.Enabled = cReadingActive.Checked
    End Sub

    Private Sub frmReadingParams_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Activate()
        Me.Focus()
        Me.TopMost = False
    End Sub
End Class
