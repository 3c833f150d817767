' Edits the saved database-connection and SMTP settings, then writes them back. On load, the
' controls are filled from clsParams.load, and the two CheckedChanged handlers are called directly
' so the enabled state matches the loaded values. OK writes each control to the "Params" section
' and closes the dialog with DialogResult.OK. ShowFrmParams shows the dialog modally and then
' re-reads the settings, so callers get the stored values whether or not OK was pressed. The test
' button sends a message using the current, unsaved SMTP fields.
Imports IXVINOR_ClassLib
Imports IXVINOR_Mail

Partial Public Class frmParams

  Public Sub New()
    InitializeComponent()
    ' Load and bOk.Click are wired here; the other handlers use Handles clauses.
    AddHandler Load, AddressOf frmParams_Load
    AddHandler bOk.Click, AddressOf bOk_Click
  End Sub

#Region " FORM EVENTS "
  ''' <summary>
  ''' Fills every field from the saved settings (clsParams.load) and sets which connection fields
  ''' can be edited.
  ''' </summary>
  Private Sub frmParams_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Dim params As CrystalBox_Viewer.clsParams = CrystalBox_Viewer.clsParams.load()
    cDefaultMode.SelectedItem = params.DefaultMode
    cReplaceLogin.Checked = params.Cnx_ReplaceLogin
    tServer.Text = params.Cnx_Server
    tLogin.Text = params.Cnx_Login
    tPassword.Text = params.Cnx_Password()
    tBase.Text = params.Cnx_Base
    cAuthWin.Checked = params.Cnx_AuthWin
    tServeurSMTP.Text = params.Mail_ServeurSMTP
    cUseSSL.Checked = params.Mail_UseSSL
    cSMTPAuth.Checked = params.Mail_AuthSMTP
    tLoginSMTP.Text = params.Mail_LoginSMTP
    tPasswordSMTP.Text = params.Mail_PasswordSMTP()
    tExpediteur.Text = params.Mail_Expediteur
    cFormatMail.SelectedItem = params.Mail_Format
    cReplaceLogin_CheckedChanged(sender, e)
    ' Only runs when replacement is on, since this handler would otherwise re-enable login and
    ' password that must stay disabled.
    If cReplaceLogin.Checked Then cAuthWin_CheckedChanged(sender, e)
  End Sub
  ''' <summary>
  ''' Saves every field under the "Params" section that clsParams.load reads, the passwords
  ''' encrypted with CrystalBox_Viewer.K, then closes the dialog.
  ''' </summary>
  Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Try
      Dim sApp As String = CrystalBox_Viewer.AppName
      ' SelectedItem is Nothing when no mode is chosen, so "MSSQL" is stored instead.
      Objets.GlobalSaveSetting(sApp, "Params", "cDefaultMode", If(cDefaultMode.SelectedItem, "MSSQL"), Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "cReplaceLogin", cReplaceLogin.Checked, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tServer", tServer.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tLogin", tLogin.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tPassword", Objets.StrCrypt(tPassword.Text, CrystalBox_Viewer.K), Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tBase", tBase.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "cAuthWin", cAuthWin.Checked, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tServeurSMTP", tServeurSMTP.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "cUseSSL", cUseSSL.Checked, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "cSMTPAuth", cSMTPAuth.Checked, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tLoginSMTP", tLoginSMTP.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tPasswordSMTP", Objets.StrCrypt(tPasswordSMTP.Text, CrystalBox_Viewer.K), Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "tExpediteur", tExpediteur.Text, Nothing)
      Objets.GlobalSaveSetting(sApp, "Params", "cFormatMail", If(cFormatMail.SelectedItem, "PDF"), Nothing)
      ' Reached only if every save succeeded; any exception goes to the Catch, which shows the
      ' message and leaves the dialog open for correction.
      Me.DialogResult = DialogResult.OK
      Me.Close()
    Catch ex As Exception
      MsgBox("Erreur lors de l'enregistrement des paramètres : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
    End Try
  End Sub
#End Region

#Region " CONTROLS EVENTS "
  Public Shared Function ShowFrmParams() As CrystalBox_Viewer.clsParams
    Dim frm As New frmParams
    frm.ShowDialog()
    frm.Dispose()
    ' Reading again after the dialog closes returns the previous saved values if the user
    ' cancelled or saving failed.
    Return CrystalBox_Viewer.clsParams.load()
  End Function
  Private Sub cReplaceLogin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cReplaceLogin.CheckedChanged
    ' For example, with replacement on and Windows auth on, server, base and the auth box are
    ' editable while login and password stay disabled.
    If cReplaceLogin.Checked Then
      tServer.Enabled = True
      tLogin.Enabled = Not cAuthWin.Checked
      tPassword.Enabled = Not cAuthWin.Checked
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
      ' Field checks have their own Try so their failures get a distinct message and stop before
      ' asking for an address.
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
          ' A failed Send is turned into an exception carrying LastErrorString, so the inner Catch
          ' releases Mail once and rethrows to the outer Catch, which shows the reason.
          If Mail.Send(False) Then
            Mail.Release()
            MsgBox("Message de test correctement envoyé à l'adresse de support", MsgBoxStyle.Information, Me.Text)
          Else
            Throw New Exception(Mail.LastErrorString)
          End If
        Catch ex As Exception
          Mail.Release()
          Throw
        End Try
      End If
    Catch ex As Exception
      MsgBox("Message de test non envoyé : " & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
    End Try
  End Sub
  Private Function TestSMTPFields() As Boolean
    Dim bValid As Boolean = True
    ' Only the server is required; login and password may be blank even when SMTP authentication
    ' is checked.
    If tServeurSMTP.Text = "" Then
      MsgBox("Veuillez saisir un serveur SMTP !", MsgBoxStyle.Exclamation)
      tServeurSMTP.Focus()
      bValid = False
    End If
    Return bValid
  End Function

#End Region

End Class
