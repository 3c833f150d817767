Imports IXVINOR_ClassLib
Imports IXVINOR_Mail

Partial Public Class frmParams

  Public Sub New()
    InitializeComponent()
    ' Load and bOk.Click are attached here rather than with Handles; adding Handles as well would
    ' run them twice.
    AddHandler Load, AddressOf frmParams_Load
    AddHandler bOk.Click, AddressOf bOk_Click
  End Sub

#Region " FORM EVENTS "
#End Region

#Region " CONTROLS EVENTS "
  ''' <summary>
  ''' Opens the dialog modally and returns the settings read back through clsParams.load, whether
  ''' the user confirmed or cancelled.
  ''' </summary>
  Public Shared Function ShowFrmParams() As CrystalBox_Viewer.clsParams
    Dim frm As New frmParams
    frm.ShowDialog()
    Return CrystalBox_Viewer.clsParams.load()
  End Function
  Private Sub cReplaceLogin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cReplaceLogin.CheckedChanged
    If cReplaceLogin.Checked Then
      tServer.Enabled = True
      tLogin.Enabled = True
      tPassword.Enabled = True
      tBase.Enabled = True
      cAuthWin.Enabled = True
    Else
      tServer.Enabled = False
      tLogin.Enabled = False
      tPassword.Enabled = False
      tBase.Enabled = False
      cAuthWin.Enabled = False
    End If
  End Sub
  ''' <summary>
  ''' Login and password can only be edited while Windows authentication is off.
  ''' </summary>
  Private Sub cAuthWin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cAuthWin.CheckedChanged
    If cAuthWin.Checked Then
      tLogin.Enabled = False
      tPassword.Enabled = False
    Else
      tLogin.Enabled = True
      tPassword.Enabled = True
    End If
  End Sub
  Private Sub bTestMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTestMail.Click
    Try
      ' TestSMTPFields shows its own message, so a False result just stops here.
      If Not Me.TestSMTPFields Then Exit Sub
    Catch ex As Exception
      MsgBox("Erreur lors du contrôle des champs SMTP : " & ex.Message)
      Exit Sub
    End Try

    Try
      Dim sto As String = Objets.InputBox("Adresse email du support : ", "Test d'envoi d'email", "", False)
      If Not Objets.IsStrEmailValid(sto) Then
        MsgBox("Le mail de support n'est pas une adresse email valide !", MsgBoxStyle.Exclamation)
      Else
        Dim Mail As New IXVINOR_Mail.MailTools(tExpediteur.Text, sto, "[" & CrystalBox_Viewer.AppName & "] Test d'envoi d'email", "Ceci est un message de test.", tServeurSMTP.Text, tLoginSMTP.Text, tPasswordSMTP.Text, False, Nothing, cUseSSL.Checked)
        Try
          If Mail.Send(False) Then
            Mail.Release()
            MsgBox("Message de test correctement envoyé à l'adresse de support", MsgBoxStyle.Information, Me.Text)
          Else
            ' A failed send becomes an exception so the outer handler shows a single message with
            ' LastErrorString.
            Throw New Exception(Mail.LastErrorString)
          End If
        Catch ex As Exception
          Throw
        End Try
      End If
    Catch ex As Exception
      MsgBox("Message de test non envoyé : " & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
    End Try
  End Sub
  Private Function TestSMTPFields() As Boolean
    Dim bValid As Boolean = True
    ' Only the server is required; the other SMTP fields may stay empty.
    If tServeurSMTP.Text = "" Then
      MsgBox("Veuillez saisir un serveur SMTP !", MsgBoxStyle.Exclamation)
      tServeurSMTP.Focus()
      bValid = False
    End If
    Return bValid
  End Function

#End Region

End Class
