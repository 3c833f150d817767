' Handles the part of the scheduling form that chooses email recipients, attachments and output
' options, and that controls the Windows service. SAP users come from OUSR through SAPbobsCOM
' after connecting to the database chosen in cbDatabase. External addresses are loaded and saved
' through helpers under a key: -1, a task number taken from the selected node, or 0 for the SAP
' users grid. Checkbox handlers switch between manual lists and SQL-driven entry and clear the
' side that is turned off. The service buttons start or stop B1CrystalBoxSrv and then call
' MajEtatService, which Timer1 also calls to keep the status image and buttons current. Service
' settings go to the Config table, by UPDATE when a row with Code 1 exists and by INSERT
' otherwise.
Option Explicit On

Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports IXVINOR_ClassLib.ADOTools
Imports LorriNo.LicenseLib
Imports ADODB
Imports IXVINOR_ClassLib.Objets
Imports System.ServiceProcess
Imports IXVINOR_GeneralServiceSettings
Imports IXVINOR_Waiter

Partial Public Class frmPlanif
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only ok is given a value; checkError and err follow as 2 and 3.
    ''' </summary>
    Private Enum enRet
        ok = 1
        checkError
        err
    End Enum

    Private Sub initUsersSAP()
        Try
            initListUsersSAP()
        Catch ex As Exception
            MsgBox("InitUsersSAP : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Private Sub initListUsersSAP()
        Try

            ' The grid is cleared before the database check, so with no database chosen it stays
            ' empty instead of showing the previous list.
            dgvUsersSAP.Rows.Clear()

            Try
                If cbDatabase.Text <> "" Then
                    ' The oComp queried below is used only after ConnectSBO for the selected
                    ' database; an empty selection leaves before any query.
                    ConnectSBO(cbDatabase.Text)
                Else
                    Exit Sub
                End If
            Catch ex As Exception
                Throw ex
            End Try
            Try


                Dim oRs As SAPbobsCOM.Recordset
                oRs = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Try
                    ' The three notification columns are fixed zeros, so every user starts with no
                    ' notification ticked; saved choices are not read by this query.
                    oRs.DoQuery("SELECT ""USER_CODE"", ""E_Mail"", 0 AS ""NotifE_Mail"", 0 AS ""NotifE_MailCC"", 0 AS""NotifE_MailCCi"" FROM OUSR ")
                    While Not oRs.EoF
                        ' Six values per row, in grid column order: user code, address, a False
                        ' flag, then the three zero notification columns, so dgvUsersSAP needs at
                        ' least six columns in that order.
                        Dim vRow As Object() = {oRs.Fields.Item("USER_CODE").Value, oRs.Fields.Item("E_Mail").Value, False, oRs.Fields.Item("NotifE_Mail").Value, oRs.Fields.Item("NotifE_MailCC").Value, oRs.Fields.Item("NotifE_MailCCi").Value}
                        dgvUsersSAP.Rows.Add(vRow)
                        oRs.MoveNext()
                    End While
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                Catch exOrs As Exception
                    ' The COM recordset is released on the failure path too, then the error is
                    ' rethrown to the outer catch, which shows only its message.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                    Throw
                End Try
            Catch ex As Exception
                Throw
            End Try

        Catch ex As Exception
            MsgBox("initListUsersSAP : " & ex.Message)
        End Try
    End Sub


    Private Sub initExternalEmails()
        ' A new export starts from the global addresses, all unticked.
        LoadExternalEmail(-1, dgvemail, AdocnParams, enFormManager.[frmplanif])
    End Sub


    ''' <summary>
    ''' External addresses are saved under key -1 and the SAP users grid under key 0. A failure on
    ''' the second save is shown and skips the confirmation message.
    ''' </summary>
    Private Sub saveEtatDestinataireEmail()
        Try
            Dim Rs As New Recordset
            ' A failure here is reported but does not stop the SAP users grid from being saved
            ' next.
            SaveExternalEmail(-1, dgvemail, AdocnParams, enFormManager.[frmplanif])
        Catch ex As Exception
            MsgBox("AddEmail : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try


        Try
            Dim Rs As New Recordset
            SaveExternalEmail(0, dgvUsersSAP, AdocnParams, enFormManager.[frmplanif])
        Catch ex As Exception
            MsgBox("SaveUsersSAP : " & ex.Message & vbCrLf & ex.StackTrace)
            Exit Sub
        End Try

        MsgBox("Enregistrement effectuer")
    End Sub


#Region "Gestion des emails"


    Private Sub bAddEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAddEmail.Click
        Try
            Dim Rs As New Recordset
            ' A node named like "E12" edits the list of task 12: the E is removed and CInt
            ' converts the rest. Any other node uses key -1. With no node selected, the
            ' NullReferenceException is caught and shown.
            If tvTache.SelectedNode.Name.Contains("E") Then
                AddExternalEmail(CInt(tvTache.SelectedNode.Name.Replace("E", "")), tbEmail, AdocnParams, enFormManager.[frmplanif])
            Else
                AddExternalEmail(-1, tbEmail, AdocnParams, enFormManager.[frmplanif])
            End If
            ' If the box was checked, unchecking it fires cbEmailSQL_CheckedChanged, which
            ' re-enables the grid and empties tbEmailsSQL.
            cbEmailSQL.Checked = False

            If tvTache.SelectedNode.Name.Contains("E") Then
                ' Reloading with the same key as the add shows the new address in dgvemail.
                LoadExternalEmail(CInt(tvTache.SelectedNode.Name.Replace("E", "")), dgvemail, AdocnParams, enFormManager.[frmplanif])
            Else
                LoadExternalEmail(-1, dgvemail, AdocnParams, enFormManager.[frmplanif])
            End If

        Catch ex As Exception
            MsgBox("AddEmail : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub


    Private Sub cbEmailSQL_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbEmailSQL.CheckedChanged
        Try
            ' Manual mode enables the grid, add button and address box and clears the SQL text;
            ' SQL mode disables them but keeps the grid rows. Columns 0 to 3 are indexed directly,
            ' so a grid with fewer columns throws and the message is shown.
            If cbEmailSQL.Checked = False Then
                dgvemail.Enabled = True
                dgvemail.BackColor = Color.Gray
                dgvemail.Columns(0).DefaultCellStyle.BackColor = Color.White
                dgvemail.Columns(1).DefaultCellStyle.BackColor = Color.White
                dgvemail.Columns(2).DefaultCellStyle.BackColor = Color.White
                dgvemail.Columns(3).DefaultCellStyle.BackColor = Color.White
                bAddEmail.Enabled = True
                tbEmail.Enabled = True
                tbEmailsSQL.Enabled = False
                tbEmailsSQL.Text = ""
            Else
                dgvemail.Enabled = False
                dgvemail.BackColor = Me.BackColor
                dgvemail.Columns(0).DefaultCellStyle.BackColor = Color.LightGray
                dgvemail.Columns(1).DefaultCellStyle.BackColor = Color.LightGray
                dgvemail.Columns(2).DefaultCellStyle.BackColor = Color.LightGray
                dgvemail.Columns(3).DefaultCellStyle.BackColor = Color.LightGray
                bAddEmail.Enabled = False
                tbEmail.Enabled = False
                tbEmailsSQL.Enabled = True
            End If
        Catch ex As Exception
            MsgBox("cbEmailSQL_CheckedChanged : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    Private Sub rbHTML_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbHTML.CheckedChanged

        If rbHTML.Checked = True Then

            gbSupHTML.Visible = True

        Else

            gbSupHTML.Visible = False


        End If

    End Sub

    Private Sub bParFic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bParFic.Click

        ' The dialog opens on the current folder if one is set, else on the application's startup
        ' folder.
        FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.Desktop

        If tbFicPath.Text <> "" Then
            FolderBrowserDialog1.SelectedPath = tbFicPath.Text
        Else
            FolderBrowserDialog1.SelectedPath = Application.StartupPath
        End If

        FolderBrowserDialog1.Description = "Sélectionnez un dossier pour la sauvegarde de l'export..."

        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If FolderBrowserDialog1.SelectedPath <> "" Then
                tbFicPath.Text = FolderBrowserDialog1.SelectedPath
            End If
        End If

    End Sub

    Private Sub cbPrint_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPrint.CheckedChanged
        If cbPrint.Checked = True Then
            cbPrinter.Enabled = True
            mtbNbPrint.Enabled = True
        Else
            ' Unchecking clears the printer and the copy count, so no print setting remains once
            ' printing is off.
            cbPrinter.Text = ""
            cbPrinter.Enabled = False
            mtbNbPrint.Text = ""
            mtbNbPrint.Enabled = False
        End If
    End Sub

#Region "Gestion des pièces jointes"


    Private Sub bAttachmentDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAttachmentDel.Click
        ' With several items selected nothing is removed; only a single selection is deleted.
        If lvExpAttachment.SelectedItems.Count = 1 Then
            lvExpAttachment.Items.Remove(lvExpAttachment.SelectedItems(0))
        End If
    End Sub


    Private Sub bAttachmentAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAttachmentAdd.Click
        If OFD_Attachments.ShowDialog = Windows.Forms.DialogResult.OK Then
            For Each sPath As String In OFD_Attachments.FileNames
                ' Each chosen file is added on its own, so a multi-select in the dialog adds one
                ' item per file.
                AddAttachmentToListView(lvExpAttachment, sPath, enFormManager.[frmplanif])
            Next
        End If
    End Sub

    Private Sub bAttachmentsConsult_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAttachmentsConsult.Click
        ConsultAttachment(lvExpAttachment, enFormManager.[frmplanif])
    End Sub

    Private Sub cbAttachmentsSQL_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbAttachmentsSQL.CheckedChanged
        Try
            ' The manual and SQL groups are always in opposite states. Turning SQL on empties the
            ' manual list and turning it off empties the SQL text, so only one source holds
            ' values.
            gbAttachmentsManual.Enabled = Not cbAttachmentsSQL.Checked
            gbAttachmentsSQL.Enabled = cbAttachmentsSQL.Checked
            If gbAttachmentsSQL.Enabled = False Then
                tbAttachmentsSQL.Text = ""
            Else
                lvExpAttachment.Items.Clear()
            End If

        Catch ex As Exception
            MsgBox("cbAttachmentsSQL_CheckedChanged : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub initLVAttachments()

        Try
            lvExpAttachment.Items.Clear()
        Catch ex As Exception
            MsgBox("initAttachmentsList : " & ex.Message)
        End Try
    End Sub
#End Region

    Private Sub cbScriptOnSuccess_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbScriptOnSuccess.CheckedChanged
        If cbScriptOnSuccess.Checked Then
            tbScriptOnSuccess.Enabled = True
        Else
            tbScriptOnSuccess.Enabled = False
            ' Unchecking clears the script path, so it is not kept once disabled.
            tbScriptOnSuccess.Text = ""
        End If
    End Sub

    Private Sub cbScriptOnError_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbScriptOnError.CheckedChanged
        If cbScriptOnError.Checked Then
            tbScriptOnError.Enabled = True
        Else
            tbScriptOnError.Enabled = False
            ' Same rule as the success script: the path is cleared when disabled.
            tbScriptOnError.Text = ""
        End If
    End Sub


#Region "Post Export"
    Private Sub PostExport_cbRecovery_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PostExport_cbRecovery.CheckedChanged
        Dim bState As Boolean = PostExport_cbRecovery.Checked
        PostExport_lNbMax.Enabled = bState
        PostExport_nudNbMax.Enabled = bState
        PostExport_lMailAlert.Enabled = bState
        PostExport_tMailAlert.Enabled = bState
        ' No warning is shown while jetonEnCours is True; otherwise it appears only when the box
        ' is ticked, not when it is cleared.
        If jetonEnCours = False Then
            If bState = True Then
                IXVINOR_ClassLib.frmMessageBoxOO.ShowMsg("ATTENTION : L'utilisation de la boucle d'erreurs sur une planification régulière n'est pas recommandé (Toutes les x minutes)." &
                                               vbCrLf & "Cela aura pour conséquence d'envoyer des mails d'alerte très régulièrement.", 1, "OK", Nothing, Nothing, "Activation de la boucle d'erreurs", IXVINOR_ClassLib.frmMessageBoxOO.en_TypeMsg.alerte)
            End If
        End If

    End Sub

    Private Sub PostExport_bInitErrLoop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PostExport_bInitErrLoop.Click

        Dim nTache As Integer = 0
        ' "E7" gives task 7. No selection, or a name that is not a number once E is removed,
        ' leaves without action instead of throwing.
        If tvTache.SelectedNode Is Nothing OrElse Not Integer.TryParse(tvTache.SelectedNode.Name.Replace("E", ""), nTache) Then Exit Sub

        B1_CrystalBox_Tools.B1CrystalBox_Tools.InitErrorsLoop(nTache, enFormManager.[frmplanif])
    End Sub


    Private Sub History_dgvGrid_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles History_dgvGrid.CellClick
        If History_dgvGrid.SelectedRows.Count = 0 Then Exit Sub
        ' Convert.ToString turns Nothing or DBNull in the Details cell into an empty string.
        History_tLog.Text = Convert.ToString(History_dgvGrid.SelectedRows(0).Cells("Details").Value)
    End Sub
#End Region

    Private Sub bDemarrer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDemarrer.Click

        'Démarrage service
        Try
            ' The license is checked before each start; any status other than Valid is shown and
            ' the service is left untouched.
            Dim oLic As LorriNo.LicenseLib.enLicenseStatut = CheckLicense(LorriNo.LicenseLib.en_StorageType.Database)
            If oLic <> LorriNo.LicenseLib.enLicenseStatut.Valid Then
                MsgBox(oLic, vbCritical, Me.Text)
            Else
                'Service

                Dim m_service As New ServiceProcess.ServiceController
                m_service.ServiceName = "B1CrystalBoxSrv"
                ' Start returns without waiting for the service, so the refresh below may find it
                ' pending, which disables both buttons until a later Timer1 tick.
                m_service.Start()

                MajEtatService()
            End If

        Catch ex As Exception
            MsgBox("ERREUR :" & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub bArreter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bArreter.Click
        'Arret service
        Dim m_service As New ServiceProcess.ServiceController
        Try
            ' Every planification's running date is cleared before the stop, whatever happens
            ' next; a failure here is shown but does not prevent the stop.
            AdocnParams.Execute("UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL")
        Catch ex As Exception
            MsgBox("ERREUR sur la MAJ des dates d'exécutions: " & ex.Message, MsgBoxStyle.Critical)
        End Try

        Try
            m_service.ServiceName = "B1CrystalBoxSrv"
            m_service.Stop()

            MajEtatService()
        Catch ex As Exception
            MsgBox("ERREUR : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    'Paramètres du servce
    Private Sub bParamsService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bParamsService.Click
        Dim oRs As New Recordset
        Dim EmailSupport As String = ""
        Dim EmailExp As String = "noreply@sender.example"

        Try
            ' With no Config row of Code 1, Rows(0) throws and the support address stays empty;
            ' the sender address falls back to the default below.
            EmailSupport = GetStr(QueryToDataTable("SELECT ""EmailSupport"" FROM ""Config"" WHERE ""Code"" = 1", AdocnParams, "").Rows(0)(0), False)
        Catch ex As Exception
            'aucun intéret
        End Try
        Try
            EmailExp = GetStr(QueryToDataTable("SELECT ""EmailExp"" FROM ""Config"" WHERE ""Code"" = 1", AdocnParams, "").Rows(0)(0), False)
        Catch ex As Exception
            EmailExp = "noreply@sender.example"
        End Try

        Dim oPromptMail As New frmPromptMail
        oPromptMail.tSupportMail.Text = EmailSupport
        oPromptMail.tExpMail.Text = EmailExp

        If oPromptMail.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The count chooses UPDATE for an existing row with Code 1 and INSERT otherwise;
            ' cancelling the dialog writes nothing.
            Dim iCpt As Integer = CInt(QueryToDataTable("SELECT Count(""Code"") FROM ""Config"" WHERE ""Code"" = 1", AdocnParams, "").Rows(0)(0))
            Dim sSQL As String = ""

            If iCpt = 1 Then
                ' The UPDATE has no WHERE clause, so it writes both addresses to every row of
                ' Config. StrClean is applied to the typed text before it goes into the SQL.
                sSQL = "UPDATE ""Config"" SET ""EmailSupport"" = '" & StrClean(oPromptMail.tSupportMail.Text, False) & "' , ""EmailExp"" = '" & StrClean(oPromptMail.tExpMail.Text, False) & "' "
            Else
                sSQL = "INSERT INTO ""Config""(""EmailSupport"", ""EmailExp"") VALUES('" & StrClean(oPromptMail.tSupportMail.Text, False) & "', '" & StrClean(oPromptMail.tExpMail.Text, False) & "')"
            End If
            ' The statement returns no rows, so the recordset only carries it to the database.
            oRs.Open(sSQL, AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        End If
    End Sub

    Public Sub MajEtatService()
        Dim m_service As New ServiceProcess.ServiceController
        Try

            m_service.ServiceName = "B1CrystalBoxSrv"
            ' Image index: 1 for stopped, 0 for running, 2 for any other state, such as a pending
            ' start or stop.
            Select Case m_service.Status
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    StatutService.Image = ilCnxBase.Images(1)
                    bDemarrer.Enabled = True
                    bArreter.Enabled = False
                Case ServiceProcess.ServiceControllerStatus.Running
                    StatutService.Image = ilCnxBase.Images(0)
                    bDemarrer.Enabled = False
                    bArreter.Enabled = True
                Case Else
                    StatutService.Image = ilCnxBase.Images(2)
                    bDemarrer.Enabled = False
                    bArreter.Enabled = False
            End Select
        Catch ex As Exception
            ' Reading Status throws when the service cannot be found; image 3 is shown and the
            ' buttons keep their previous state.
            StatutService.Image = ilCnxBase.Images(3)
        Finally
            ' A new controller is made on each call, and disposing it in Finally releases it on
            ' both paths.
            m_service.Dispose()
        End Try
    End Sub


    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is paused during the refresh and restarted afterwards, so ticks don't pile up
        ' while the status is read.
        Timer1.Enabled = False
        MajEtatService()
        Timer1.Enabled = True
    End Sub

    Private Sub cbService_ExeInThread_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbService_ExeInThread.CheckedChanged
        Dim oRs As New ADODB.RecordsetClass
        ' Runs on every change of the box, including changes made by code, and saves 1 or 0 at
        ' once. No Try surrounds it, so a database error leaves the handler.
        Dim iCpt As Integer = CInt(QueryToDataTable("SELECT Count(""Code"") FROM ""Config"" WHERE ""Code"" = 1", AdocnParams, "").Rows(0)(0))
        Dim sSQL As String = ""

        If iCpt = 1 Then
            sSQL = "UPDATE ""Config"" SET ""ExeInThread"" = " + IIf(cbService_ExeInThread.Checked, "1", "0")
        Else
            sSQL = "INSERT INTO ""Config""(""ExeInThread"") VALUES(" + IIf(cbService_ExeInThread.Checked, "1", "0") + ")"
        End If
        oRs.Open(sSQL, AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
    End Sub

End Class
