' Shows the licence state read from LicenseLib and offers four ways to change it: activation with
' a licence number of at least 32 characters, import of a licence file picked in a file dialog,
' and emailed requests for either a file licence or a demo licence. FrmLicServ_Refresh copies the
' install number, user count, expiry date and status into the form. Both activation paths call
' VerifieImport and then that refresh, so the fields show the new state. The two request handlers
' share a two-click sequence on tInstallNr: the first click unlocks the field for typing, and the
' next click locks it again and sends.
Imports IXVINOR_ClassLib

Public Class FrmLicServ
    ''' <summary>
    ''' Public, so code outside the form can also refresh it. The status colour is reset to red
    ''' first, and only the Valid case turns it green, so every other status appears red, including
    ''' an unmatched one shown as "-".
    ''' </summary>
    Public Sub FrmLicServ_Refresh()
        tInstallNr.Text = LicenseLib.InstallNr
        tNbUsers.Text = LicenseLib.NbUsers.ToString
        ' The expiry date is written day first, as two-digit day, two-digit month and four-digit
        ' year separated by slashes.
        tDateExp.Text = Format(LicenseLib.ExpirationDate, "dd/MM/yyyy")
        tStatut.ForeColor = Color.Red
        Me.Refresh()

        Select Case LicenseLib.Statut
            Case LicenseLib.enLicenseStatut.Valid
                tStatut.ForeColor = Color.Green
                tStatut.Text = "Valide"
            Case LicenseLib.enLicenseStatut.Empty
                tStatut.Text = "Licence absente"
            Case LicenseLib.enLicenseStatut.Corrupted
                tStatut.Text = "Licence corrompue"
            Case LicenseLib.enLicenseStatut.Expired
                tStatut.Text = "Licence expirée"
            Case LicenseLib.enLicenseStatut.InvalidInstallNr
                tStatut.Text = "Numéro d'installation incorrect"
            Case LicenseLib.enLicenseStatut.InvalidUser
                tStatut.Text = "L'utilisateur n'a pas de licence"
            Case LicenseLib.enLicenseStatut.TooManyUsers
                tStatut.Text = "Licence affectée à trop d'utilisateurs"
            Case Else
                tStatut.Text = "-"
        End Select

        Me.Text = "Licence " + LicenseLib.AppName

    End Sub


    Private Sub bActiver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bActiver.Click
        '--------------------------------------------------
        ' Active le logiciel via le service de licence
        '--------------------------------------------------

        Try
            Dim strLicNumber As String
            strLicNumber = tLicNumber.Text
            ' Only the length is checked here. A number shorter than 32 characters stops before
            ' any request, and anything longer goes on to HttpGetLicense unchanged.
            If strLicNumber.Length < 32 Then
                MsgBox("Numéro de licence invalide", vbCritical)
                Exit Sub
            End If

            ' An exception from fetching or verifying skips the refresh and goes to the Catch, so
            ' the form keeps showing the previous licence state.
            Call LicenseLib.HttpGetLicense(strLicNumber)
            LicenseLib.VerifieImport()
            Call Me.FrmLicServ_Refresh()

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        End Try

    End Sub

    Private Sub bParcourir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bParcourir.Click

        Try
            Dim objDialog As OpenFileDialog

            objDialog = New OpenFileDialog
            objDialog.Title = "Sélection le fichier de licence"
            objDialog.Filter = "Tous les fichiers (*.*)|*.*"
            objDialog.AutoUpgradeEnabled = False
            ' On cancel the handler leaves and tLicFile keeps its previous path. Nothing is
            ' imported until bImporter is clicked.
            If objDialog.ShowDialog() = DialogResult.OK Then
                tLicFile.Text = objDialog.FileName
            Else
                Exit Sub
            End If
            objDialog.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        End Try

    End Sub

    Private Sub bImporter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bImporter.Click
        '--------------------------------------------------
        ' Active le logiciel via un fichier de licence
        '--------------------------------------------------

        Try
            ' Reads the file named in tLicFile through Objets.FileRead and passes the result to
            ' ImporteLicence. Any exception from reading, importing or verifying is shown in a
            ' message box, and the refresh is skipped.
            LicenseLib.ImporteLicence(Objets.FileRead(tLicFile.Text, False, True, Nothing, True))
            LicenseLib.VerifieImport()
            Call Me.FrmLicServ_Refresh()

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        End Try
    End Sub

    Private Sub bDemande_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDemande.Click
        '----------------------------------------------------------------
        ' Envoi une demande de licence fichier par email
        '----------------------------------------------------------------

        Try
            ' On the first click the install number is locked, so the field is unlocked, the user
            ' is asked to type the server's install number, and nothing is sent. The next click
            ' relocks the field and sends.
            If tInstallNr.ReadOnly = True Then
                tInstallNr.ReadOnly = False
                MsgBox("Veuillez saisir le numéro d'installation du serveur de licence.", MsgBoxStyle.Information)
                tInstallNr.Focus()
                Exit Sub
            End If

            tInstallNr.ReadOnly = True

            Dim strInstallNr, strEMail As String
            Dim bolDemo As Boolean

            strInstallNr = tInstallNr.Text
            strEMail = tEmailDmd.Text
            ' False marks a request for a file licence. bDemo_Click sends the same request with
            ' True.
            bolDemo = False

            ' The address only has to contain an @ and a dot somewhere, in any order, so "a.b@c"
            ' passes.
            If strEMail.Contains("@") And strEMail.Contains(".") Then

                ' A False return gives a warning, while an exception is reported separately with
                ' its message.
                If LicenseLib.SndServiceDemande(strEMail, strInstallNr, bolDemo) = True Then
                    MsgBox("Demande envoyée.", MsgBoxStyle.Information)
                Else
                    MsgBox("Une erreur s'est produite lors de la demande.", MsgBoxStyle.Exclamation)
                End If

            Else
                MsgBox("Adresse email incorrecte.", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox("Un exception s'est produite lors de la demande : " + ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub bDemo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDemo.Click
        '----------------------------------------------------------------
        ' Envoi une demande de licence temporaire par email
        '----------------------------------------------------------------

        Try
            ' Uses the same unlock-then-send sequence as bDemande_Click, but the address comes
            ' from tEMailDemo and the request is flagged as a demo.
            If tInstallNr.ReadOnly = True Then
                tInstallNr.ReadOnly = False
                MsgBox("Veuillez saisir le numéro d'installation du serveur de licence.", MsgBoxStyle.Information)
                tInstallNr.Focus()
                Exit Sub
            End If

            tInstallNr.ReadOnly = True

            Dim strInstallNr, strEMail As String
            Dim bolDemo As Boolean

            strInstallNr = tInstallNr.Text
            strEMail = tEMailDemo.Text
            bolDemo = True

            If strEMail.Contains("@") And strEMail.Contains(".") Then

                If LicenseLib.SndServiceDemande(strEMail, strInstallNr, bolDemo) = True Then
                    MsgBox("Demande envoyée.", MsgBoxStyle.Information)
                Else
                    MsgBox("Une erreur s'est produite lors de la demande.", MsgBoxStyle.Exclamation)
                End If

            Else
                MsgBox("Adresse email incorrecte.", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox("Un exception s'est produite lors de la demande : " + ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
