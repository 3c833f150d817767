Imports System.Windows.Forms
Imports IXVINOR_ClassLib.Objets

Partial Public Class LicenseLib

    ' Écran de licence SAP (frmLicence.srf) : mêmes travaux que la fenêtre Windows FrmLicServ, sur
    ' les éléments tInstallNr, tNbUsers, tDateExp, tStatut, tLicNumber, tLicFile, tEmailDmd et
    ' tEMailDemo.

    Friend Shared Sub FrmLicense_Refresh(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)

        ' Each edit text is filled by setting its Value, whereas the status further down is a
        ' static label and takes a Caption instead.
        CType(oForm.Items.Item("tInstallNr").Specific, SAPbouiCOM.EditText).Value = InstallNr
        CType(oForm.Items.Item("tNbUsers").Specific, SAPbouiCOM.EditText).Value = NbUsers.ToString
        ' The expiration date is shown day first, as two-digit day, two-digit month and four-digit
        ' year, separated by slashes.
        CType(oForm.Items.Item("tDateExp").Specific, SAPbouiCOM.EditText).Value = Format(ExpirationDate, "dd/MM/yyyy")

        Dim sStatut As String
        ' Each licence status maps to a French label, and any value not listed here shows "-".
        Select Case Statut
            Case enLicenseStatut.Valid
                sStatut = "Valide"
            Case enLicenseStatut.Empty
                sStatut = "Licence absente"
            Case enLicenseStatut.Corrupted
                sStatut = "Licence corrompue"
            Case enLicenseStatut.Expired
                sStatut = "Licence expirée"
            Case enLicenseStatut.InvalidInstallNr
                sStatut = "Numéro d'installation incorrect"
            Case enLicenseStatut.InvalidUser
                sStatut = "L'utilisateur n'a pas de licence"
            Case enLicenseStatut.TooManyUsers
                sStatut = "Licence affectée à trop d'utilisateurs"
            Case Else
                sStatut = "-"
        End Select
        CType(oForm.Items.Item("tStatut").Specific, SAPbouiCOM.StaticText).Caption = sStatut

        ' The title is set again on every refresh.
        oForm.Title = "Licence " & AppName
    End Sub

    ' Active le logiciel via le service de licence
    Private Shared Sub bValider_Click(ByVal pFormUID As String)
        Try
            Dim strLicNumber As String = GetValEditText(pFormUID, "tLicNumber")
            ' Only the length is checked here: anything of 32 characters or more is sent as is,
            ' and shorter input stops before any request.
            If strLicNumber.Length < 32 Then
                SBOapp.MessageBox("Numéro de licence invalide", 1, "Ok", "", "")
                Exit Sub
            End If

            ' The licence is fetched, then checked by VerifieImport, then the form is refreshed to
            ' show the new state; if either call throws, the refresh is skipped and only the
            ' exception text is shown.
            HttpGetLicense(strLicNumber)
            VerifieImport()
            FrmLicense_Refresh(pFormUID)

        Catch ex As Exception
            SBOapp.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    Private Shared Sub bParcourir_Click(ByVal pFormUID As String)
        Try
            Dim objDialog As New OpenFileDialog
            objDialog.Title = "Sélection le fichier de licence"
            objDialog.Filter = "Tous les fichiers (*.*)|*.*"
            objDialog.AutoUpgradeEnabled = False
            If objDialog.ShowDialog() = DialogResult.OK Then
                ' Only the chosen path is stored in tLicFile; the file itself is read later, when
                ' bImporter_Click runs.
                CType(SBOapp.Forms.Item(pFormUID).Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value = objDialog.FileName
            End If
            objDialog.Dispose()

        Catch ex As Exception
            SBOapp.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ' Active le logiciel via un fichier de licence
    Private Shared Sub bImporter_Click(ByVal pFormUID As String)
        Try
            ' The path typed or picked in tLicFile is read and its content handed to
            ' ImporteLicence, followed by the same verify-then-refresh sequence as bValider_Click.
            ImporteLicence(FileRead(GetValEditText(pFormUID, "tLicFile"), False, True, Nothing, True))
            VerifieImport()
            FrmLicense_Refresh(pFormUID)

        Catch ex As Exception
            SBOapp.MessageBox(ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ' Envoi une demande de licence fichier par email
    Private Shared Sub bDemande_Click(ByVal pFormUID As String)
        ' File requests and demo requests share EnvoieDemande and differ only in the field read
        ' and the demo flag.
        EnvoieDemande(GetValEditText(pFormUID, "tEmailDmd"), False)
    End Sub

    ' Envoi une demande de licence temporaire par email
    Private Shared Sub bDemo_Click(ByVal pFormUID As String)
        EnvoieDemande(GetValEditText(pFormUID, "tEMailDemo"), True)
    End Sub

    ' Dans SAP, la société et le numéro d'installation sont connus : SndDemande les envoie.
    Private Shared Sub EnvoieDemande(ByVal pEMail As String, ByVal pDemo As Boolean)
        Try
            ' The address check only looks for an "@" and a "." anywhere in the text, so "a.b@c"
            ' is accepted.
            If pEMail.Contains("@") And pEMail.Contains(".") Then

                ' A False result from SndDemande gives a generic error message, while an exception
                ' shows its own text.
                If SndDemande(pEMail, pDemo) = True Then
                    SBOapp.MessageBox("Demande envoyée.", 1, "Ok", "", "")
                Else
                    SBOapp.MessageBox("Une erreur s'est produite lors de la demande.", 1, "Ok", "", "")
                End If

            Else
                SBOapp.MessageBox("Adresse email incorrecte.", 1, "Ok", "", "")
            End If
        Catch ex As Exception
            SBOapp.MessageBox("Un exception s'est produite lors de la demande : " + ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

End Class
