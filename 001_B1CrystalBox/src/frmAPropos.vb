''' <summary>
''' Fenêtre "A Propos..." du menu principal : nom du produit et version du programme.
''' </summary>
Public Class frmAPropos

    Private Sub frmAPropos_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lProduit.Text = "B1-CrystalBox"
        lVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click
        Me.Close()
    End Sub

End Class
