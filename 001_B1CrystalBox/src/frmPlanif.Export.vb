' Moves one export's settings between the planning form's controls and the parameter database
' reached through AdocnParams. selectedExport fills the controls for the export node selected in
' tvTache from CRExports, CRParams, CRUsers and CRAttachments, or clears them when no node is
' selected. LoadInExport reads the controls back into a clsExport and validates fields as it goes.
' initExport and initParams reset the controls for a new export. cbParamSQL_CheckedChanged
' switches the report parameters between the grid and a selection query, and
' cbDatabase_SelectedIndexChanged reconnects the DI API and reloads the SAP users list while the
' shared loadExport flag is raised.
Imports B1_CrystalBox_Tools
Imports B1_CrystalBox_Tools.clsSAPCols
Imports LorriNo
Imports IXVINOR_ClassLib.ADOTools
Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports System.ServiceProcess
Imports Microsoft.Win32
Partial Public Class frmPlanif
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the form into pExport field by field and stops at the first invalid value: it shows a
    ''' message, paints that control red and returns enRet.checkError. Fields assigned before the
    ''' failing check stay on pExport. Each check that passes resets its control's colour to
    ''' Color.Empty, so a field marked red by an earlier failed attempt is cleared once it is valid.
    ''' </summary>
    Private Function LoadInExport(ByRef pExport As B1_CrystalBox_Tools.clsExport) As enRet

        With pExport
            .Name = tbExportName.Text

            .CnxName = cbDatabase.Text
            If .CnxName = "" Then
                MsgBox("Veuillez saisir la connexion de l'export.", MsgBoxStyle.Critical)
                cbDatabase.BackColor = Color.Red
                Return enRet.checkError
            Else
                cbDatabase.BackColor = Color.Empty
            End If
            ' The connection type is stored 1-based: SelectedIndex 0 gives 1, and no selection
            ' (-1) gives 0. selectedExport maps it back with Items(CnxType - 1), and maps 0 to no
            ' selection.
            .CnxType = cbCnxType.SelectedIndex + 1

            .IfRow = cbIfRow.Checked

            ' The parameter collection is keyed by the export's current Code and filled from the
            ' rows of dgvParams.
            Dim pParamsRpt As New B1_CrystalBox_Tools.clsParamsRPT(.Code, AdocnParams)
            B1_CrystalBox_Tools.B1CrystalBox_Tools.ParamsRPTToClsParams(dgvParams, pParamsRpt, 1)
            .ParamsRPT = pParamsRpt

            'Selection des documents
            .ParamsRPTSQL = ""
            If LTrim(tbParamsSQL.Text).StartsWith("/*") Then
                MsgBox("Veuillez ne pas mettre de commentaire (/*...*/) au début de la requête de sélection des documents." & vbCrLf &
                                  "Le commentaire doit être mis après la requête.", MsgBoxStyle.Critical)
                tbParamsSQL.BackColor = Color.Red
                Return enRet.checkError
            Else
                tbParamsSQL.BackColor = Color.Empty
            End If
            ' When cbParamSQL is unchecked, its handler has already emptied tbParamsSQL, so "" is
            ' stored and the grid parameters apply.
            .ParamsRPTSQL = tbParamsSQL.Text

            'Destinataires
            Dim pReceivers As New B1_CrystalBox_Tools.clsReceivers(.Code, AdocnParams)
            ' SAP users and external addresses are both merged into the single pReceivers
            ' collection.
            B1CrystalBox_Tools.UsersSAPToClsReceivers(dgvUsersSAP, pReceivers, enFormManager.[frmplanif])
            B1CrystalBox_Tools.ExternalEmailsToClsReceivers(dgvemail, pReceivers, enFormManager.[frmplanif])
            .Receivers = pReceivers

            'SQL Email
            .EmailSQL = tbEmailsSQL.Text

            'Email expediteur
            .Emailer = tbMailExp.Text

            'Sujet
            .MailSubject = tbMailSubject.Text

            'Corps
            .MailBody = tbMailBody.Text
            .MailBodyForceHTML = cbForceBodyHTML.Checked
            .MailBodyEncodingHTML = cbBodyEncodingHTML.Checked

            'Type de fichier
            If rbPDF.Checked Then
                ' The radio buttons are tested in this fixed order. If none is checked, the format
                ' falls back to HTML.
                .ExportFormatType = clsExport.enExportFormat.PDF
            ElseIf rbWord.Checked Then
                .ExportFormatType = clsExport.enExportFormat.WORD
            ElseIf rbExcel.Checked Then
                .ExportFormatType = clsExport.enExportFormat.EXCEL
            ElseIf rbExcelWorkbook.Checked Then
                .ExportFormatType = clsExport.enExportFormat.EXCELWORKBOOK
            ElseIf rbRTF.Checked Then
                .ExportFormatType = clsExport.enExportFormat.RTF
            ElseIf rbHTML.Checked Then
                .ExportFormatType = clsExport.enExportFormat.HTML
            ElseIf rbCSV.Checked Then
                .ExportFormatType = clsExport.enExportFormat.CSV
            Else
                .ExportFormatType = clsExport.enExportFormat.HTML
            End If

            'Chemin fichier
            .ExportFilePath = tbFicPath.Text
            ' A path containing "$[" is accepted without a folder check. Any other path must be an
            ' existing directory, for example "C:\Exports" passes only if that folder is present.
            If .ExportFilePath.Contains("$[") = False AndAlso Not IO.Directory.Exists(.ExportFilePath) Then
                MsgBox("Veuillez saisir un chemin de dossier valide pour l'export.", MsgBoxStyle.Critical)
                tbFicPath.BackColor = Color.Red
                Return enRet.checkError
            Else
                tbFicPath.BackColor = Color.Empty
            End If

            'Nom fichier
            .ExportFileName = tbFicName.Text
            ' The only rule is that the name contains a dot somewhere: "report.pdf" passes and
            ' "report" fails. The extension is not compared with the chosen format.
            If Not .ExportFileName.Contains(".") Then
                MsgBox("Veuillez saisir un nom de fichier valide pour l'export.", MsgBoxStyle.Critical)
                tbFicName.BackColor = Color.Red
                Return enRet.checkError
            Else
                tbFicName.BackColor = Color.Empty
            End If

            ' The refresh settings are written only for HTML exports. An empty refresh field
            ' becomes "60". For other formats, these properties keep whatever pExport already
            ' held.
            If .ExportFormatType = clsExport.enExportFormat.HTML Then
                .ExportHTMLRefresh = IIf(mtbRefreshHTML.Text = "", "60", mtbRefreshHTML.Text)
                .ExportHTMLRefreshURL = tbHTML_URL.Text
            End If

            ' Printing depends on the printer text, not on cbPrint. The copy count defaults to "1"
            ' only when a printer name is present.
            .Printer = cbPrinter.Text
            If .Printer <> "" Then
                .NumOfPrint = IIf(mtbNbPrint.Text = "", "1", mtbNbPrint.Text)
            End If


            'LV Attachments

            Dim pAttachments As New B1_CrystalBox_Tools.clsAttachments(.Code, AdocnParams)
            ' Attachments come from the list view entries of lvExpAttachment.
            B1CrystalBox_Tools.AttachmentsToClsAttachments(lvExpAttachment, pAttachments, 1)

            .Attachments = pAttachments

            'SQL Attachments
            .AttachmentsSQL = tbAttachmentsSQL.Text


            'Script post export
            .ScriptAfterSuccess = tbScriptOnSuccess.Text

            ' ScriptAfterError and the error-recovery settings are saved as entered, even when the
            ' matching checkboxes are unchecked.
            .ScriptAfterError = tbScriptOnError.Text

            ' The alert address is checked only when recovery is active. It must be non-empty and
            ' contain "@", so "ops@site" passes and "ops" fails.
            .ErrorsLoopActive = PostExport_cbRecovery.Checked
            ' CType rounds the decimal spinner value to an Integer.
            .ErrorsLoopNbMax = CType(PostExport_nudNbMax.Value, Integer)
            .ErrorsLoopMailAlert = PostExport_tMailAlert.Text
            If .ErrorsLoopActive Then
                If .ErrorsLoopMailAlert = "" OrElse Not .ErrorsLoopMailAlert.Contains("@") Then
                    MsgBox("Veuillez saisir un email d'alerte valide", MsgBoxStyle.Critical)
                    PostExport_tMailAlert.BackColor = Color.Red
                    Return enRet.checkError
                End If
            End If
            ' The alert field's colour is reset on every path that reaches success, including when
            ' recovery is off.
            PostExport_tMailAlert.BackColor = Color.Empty
            Return enRet.ok
        End With


    End Function

    ''' <summary>
    ''' Raises loadExport for the duration of the call, and the Finally block lowers it again on
    ''' every path. The DI API reconnect to the chosen database runs only when a Cnx row with Code 1
    ''' exists; the selected column is never read.
    ''' </summary>
    Private Sub cbDatabase_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbDatabase.SelectedIndexChanged

        Dim rsetCnx As New ADODB.Recordset
        Try
            loadExport = True
            rsetCnx.Open("SELECT ""GeneralSettings"" FROM ""Cnx"" WHERE ""Code"" = 1", AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not rsetCnx.EOF Then

                Dim pWait As New IXVINOR_Waiter.clsWaiter

                pWait.Show("Connexion DI API en cours...", "CC")
                ' DoEvents lets the waiter window paint before the blocking DI API connection
                ' starts.
                System.Windows.Forms.Application.DoEvents()
                Try
                    ' If the connection fails, the waiter is closed before the exception reaches
                    ' the outer handler, which shows the message.
                    ConnectSBO(cbDatabase.Text)
                Catch ex As Exception
                    pWait.Close()
                    Throw ex
                End Try
                pWait.Close()

                ' The SAP users grid is rebuilt after connecting, so it lists the users of the
                ' newly chosen database.
                initListUsersSAP()

            End If

            loadExport = False

        Catch ex As Exception
            MsgBox("cbDatabase_SelectedIndexChanged : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        Finally
            loadExport = False
            If rsetCnx.State <> ADODB.ObjectStateEnum.adStateClosed Then rsetCnx.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Handles three cases. With no selected node, every control is cleared. A level-2 node loads
    ''' that export in stages. Any other level leaves the form unchanged. Each stage rethrows with
    ''' its own message, and the outer handler closes the waiter and shows the message. A failure
    ''' stops later stages, so controls filled by earlier stages stay filled.
    ''' </summary>
    Private Sub selectedExport()

        Dim pWait As New IXVINOR_Waiter.clsWaiter

        Try

            If tvTache.SelectedNode Is Nothing Then

                tbExportName.Text = ""
                cbDatabase.Text = ""

                ' Resetting the connection type requires cbCnxType to hold at least one item.
                cbCnxType.Text = cbCnxType.Items(0)
                cbIfRow.Checked = False
                initParams()
                cbParamSQL.Checked = False
                tbParamsSQL.Text = ""

                dgvUsersSAP.Rows.Clear()

                initExternalEmails()

                cbEmailSQL.Checked = False
                tbEmailsSQL.Text = ""
                tbMailExp.Text = ""
                tbMailSubject.Text = ""
                tbMailBody.Text = ""
                cbForceBodyHTML.Checked = False
                cbBodyEncodingHTML.Checked = False

                rbPDF.Checked = True
                tbFicPath.Text = ""
                tbFicName.Text = ""

                mtbRefreshHTML.Text = ""
                tbHTML_URL.Text = ""

                cbPrint.Checked = False
                cbPrinter.Text = ""
                mtbNbPrint.Text = ""
                initLVAttachments()

                cbAttachmentsSQL.Checked = False
                tbAttachmentsSQL.Text = ""

                cbScriptOnSuccess.Checked = False
                tbScriptOnSuccess.Text = ""

                cbScriptOnError.Checked = False
                tbScriptOnError.Text = ""

                PostExport_cbRecovery.Checked = False

                ' Ten retries is the default when nothing is selected.
                PostExport_nudNbMax.Value = New Decimal(10)

                PostExport_tMailAlert.Text = ""

                History_dgvGrid.DataSource = Nothing
                History_tLog.Text = ""

            ElseIf tvTache.SelectedNode.Level = 2 Then

                pWait.Show("Chargement des paramètres...", "CC")
                System.Windows.Forms.Application.DoEvents()

                Dim dtSource As New DataTable, rowSource As DataRow
                ' Tree node names carry letter prefixes. Removing "E" from the export node name,
                ' for example "E12", gives "12". The parent node gives the file code after "F" is
                ' removed, and the grandparent gives the task code after "T" is removed.
                Dim ExportCode As String = tvTache.SelectedNode.Name.Replace("E", ""),
                    SQL As String = "", sqlEmail As String = "", attachSQL As String = ""

                Try

                    Dim pChrono As New IXVINOR_ClassLib.clsChrono(True, True)
                    ' Each code is converted with CInt before concatenation, so only integers
                    ' reach the SQL text; a non-numeric node name throws and is reported by the
                    ' stage handler. The join keeps only the export whose file and task match the
                    ' node's path.
                    dtSource = QueryToDataTable("SELECT f.""TaskCode"", e.* FROM ""CRFiles"" f " &
                                                "INNER JOIN ""CRExports"" e ON e.""CRFileCode"" = f.""Code"" " &
                                                "AND f.""Code"" = " & CInt(tvTache.SelectedNode.Parent.Name.Replace("F", "")) & " " &
                                                "AND e.""Code"" = " & CInt(ExportCode) & " " &
                                                "AND f.""TaskCode"" = " & CInt(tvTache.SelectedNode.Parent.Parent.Name.Replace("T", "")), AdocnParams, "ExportFile")

                    ' If no row matches, Rows(0) throws, and the load is reported as a
                    ' parameter-loading error.
                    rowSource = dtSource.Rows(0)

                    tbExportName.Text = CStr(rowSource("Name"))

                    If CBool(rowSource("IfRow")) OrElse rowSource("IfRow") = 1 Then
                        cbIfRow.Checked = True
                    Else
                        cbIfRow.Checked = False
                    End If

                    Dim oldCnxCode As String = cbDatabase.Text


                    ' Assigning the database text can change the combo's selection, which can
                    ' raise cbDatabase_SelectedIndexChanged and reconnect the DI API.
                    cbDatabase.Text = rowSource("DB")
                    If CInt(rowSource("CnxType")) > 0 Then
                        cbCnxType.Text = cbCnxType.Items(rowSource("CnxType") - 1)
                    Else
                        cbCnxType.SelectedIndex = -1
                    End If

                    SQL = rowSource("ParamsSQL").ToString()
                    sqlEmail = rowSource("EmailsSQL").ToString()

                    tbMailExp.Text = rowSource("EmailExpediteur").ToString()
                    tbMailSubject.Text = rowSource("MailSubject").ToString()
                    ' Normalises line breaks: CRLF first becomes CR, then every CR becomes CRLF.
                    ' So "a\r\nb" and "a\rb" both end as "a\r\nb", while a lone LF is left as it
                    ' is.
                    tbMailBody.Text = rowSource("MailBody").ToString().Replace(vbCrLf, vbCr).Replace(vbCr, vbCrLf)
                    cbForceBodyHTML.Checked = CBool(rowSource("MailBodyForceHTML").ToString())
                    cbBodyEncodingHTML.Checked = CBool(rowSource("MailBodyEncodingHTML").ToString())

                    Dim value = rowSource("FileType")

                    ' Stored file types 1 to 7 select one radio button each. Any other value
                    ' leaves the previously checked button in place.
                    If value = 1 Then
                        rbPDF.Checked = True
                    ElseIf value = 2 Then
                        rbWord.Checked = True
                    ElseIf value = 3 Then
                        rbExcel.Checked = True
                    ElseIf value = 4 Then
                        rbRTF.Checked = True
                    ElseIf value = 5 Then
                        rbHTML.Checked = True
                    ElseIf value = 6 Then
                        rbExcelWorkbook.Checked = True
                    ElseIf value = 7 Then
                        rbCSV.Checked = True
                    End If

                    tbFicPath.Text = rowSource("PathSave").ToString()
                    tbFicName.Text = rowSource("NameSave").ToString()
                    mtbRefreshHTML.Text = rowSource("RefreshHTML").ToString()
                    tbHTML_URL.Text = rowSource("RefreshHTML_URL").ToString()

                    ' The print option is considered on when a printer name is stored. The copy
                    ' count is loaded only in that case, so with no printer stored, cbPrinter and
                    ' mtbNbPrint keep their previous contents.
                    cbPrint.Checked = (rowSource("PrinterName").ToString() <> "")
                    If cbPrint.Checked Then

                        cbPrinter.Text = rowSource("PrinterName").ToString()
                        mtbNbPrint.Text = rowSource("NumOfPrint").ToString()
                    End If

                    attachSQL = rowSource("AttachmentsSQL").ToString()

                    Dim value2 As String

                    value2 = rowSource("AfterScriptOnSuccess").ToString()
                    ' Each script checkbox follows whether its script text is non-empty.
                    cbScriptOnSuccess.Checked = (value2 <> "")
                    tbScriptOnSuccess.Text = value2

                    value2 = rowSource("AfterScriptOnError").ToString()
                    cbScriptOnError.Checked = (value2 <> "")
                    tbScriptOnError.Text = value2

                    'Récupération erreurs des scripts de postExport
                    PostExport_cbRecovery.Checked = CBool(rowSource("AfterScriptErrorsLoopActive"))
                    PostExport_nudNbMax.Value = CDec(rowSource("AfterScriptErrorsLoopNbMax"))
                    PostExport_tMailAlert.Text = rowSource("AfterScriptErrorsLoopMailAlert").ToString()

                    ' Parameter values are cleared here, before LoadRPTParams rebuilds the grid
                    ' for this export in the next stage.
                    initParams()
                    pWait.Close()

                Catch ex As Exception
                    Throw New Exception("Erreur lors du chargement des paramètres : " & ex.Message, ex)

                End Try
                pWait.Show("Chargement des paramètres du RPT...", "CC")
                System.Windows.Forms.Application.DoEvents()
                Try

                    LoadRPTParams(ExportCode, dgvParams, tvTache, AdocnParams, 1)
                    pWait.Close()
                Catch ex As Exception
                    Throw New Exception("Erreur lors du chargement des paramètres RPT : " & ex.Message, ex)

                End Try

                pWait.Show("Alimentation des paramètres du RPT...", "CC")
                System.Windows.Forms.Application.DoEvents()

                Try
                    ' With a stored selection query, the checkbox is ticked, and its handler
                    ' disables the grid. Without one, unticking the box runs the handler, which
                    ' empties tbParamsSQL and re-enables the grid. The stored values are then
                    ' copied in.
                    If SQL <> "" Then
                        cbParamSQL.Checked = True
                        tbParamsSQL.Text = SQL

                    Else
                        cbParamSQL.Checked = False
                        dtSource = QueryToDataTable("SELECT p.* FROM ""CRParams"" p INNER JOIN ""CRExports"" e ON e.""Code"" = p.""CRExportCode"" AND e.""Code"" = " & CInt(ExportCode), AdocnParams, "ExportRPT")

                        ' Each stored parameter is matched by name against column 0 of the grid,
                        ' and the first matching row gets the value in column 1. Stored parameters
                        ' with no matching row are ignored.
                        For Each rowSource In dtSource.Rows

                            For Each row As DataGridViewRow In dgvParams.Rows


                                If row.Cells(0).Value = rowSource("Params").ToString() Then
                                    row.Cells(1).Value = rowSource("ParamsValues").ToString()
                                    Exit For

                                End If

                            Next
                        Next
                    End If
                    pWait.Close()
                Catch ex As Exception
                    Throw New Exception("Erreur lors du l'alimentation des paramètres RPT : " & ex.Message, ex)

                End Try

                Try
                    ' The SAP users list is rebuilt before the stored notification flags are
                    ' applied to it.
                    initListUsersSAP()

                Catch ex As Exception
                    Throw New Exception("Erreur lors de la récupération des utilisateurs SAP : " & ex.Message, ex)
                End Try
                Try
                    dtSource = QueryToDataTable(
                                                "SELECT u.* " &
                                                "FROM ""CRUsers"" u " &
                                                "INNER JOIN ""CRExports"" e " &
                                                "ON e.""Code"" = u.""CRExportCode"" " &
                                                "AND e.""Code"" = " & CInt(ExportCode) & " " &
                                                "AND u.""UserSAP"" IS NOT NULL", AdocnParams, "ExportUsers")


                    ' Rows are matched on the user code in column 0. Columns 2 to 5 receive the
                    ' SAP, e-mail, CC and BCC flags. Stored users that are not in the grid are
                    ' skipped.
                    For Each rowSource In dtSource.Rows

                        For Each row As DataGridViewRow In dgvUsersSAP.Rows
                            If row.Cells(0).Value = rowSource("UserSAP").ToString() Then

                                row.Cells(2).Value = CBool(rowSource("NotifSAP"))
                                row.Cells(3).Value = CBool(rowSource("NotifE_Mail"))
                                row.Cells(4).Value = CBool(rowSource("NotifE_MailCC"))
                                row.Cells(5).Value = CBool(rowSource("NotifE_MailCCi"))

                                Exit For

                            End If

                        Next
                    Next
                Catch ex As Exception
                    Throw New Exception("Erreur lors de l'alimentation des utilisateurs SAP : " & ex.Message, ex)

                End Try

                Try
                    LoadExternalEmail(ExportCode, dgvemail, AdocnParams, enFormManager.[frmplanif])
                Catch ex As Exception
                    Throw New Exception("Erreur lors du chargement des emails externes : " & ex.Message, ex)
                End Try

                ' The e-mail query checkbox follows whether a query is stored. Without one, the
                ' text box is emptied explicitly.
                If sqlEmail <> "" Then
                    cbEmailSQL.Checked = True
                    tbEmailsSQL.Text = sqlEmail
                Else
                    cbEmailSQL.Checked = False
                    tbEmailsSQL.Text = ""
                End If

                Try
                    ' A stored attachment query takes the place of the list. Otherwise the list
                    ' view is emptied and refilled with each stored FilePath.
                    If attachSQL <> "" Then
                        cbAttachmentsSQL.Checked = True
                        tbAttachmentsSQL.Text = attachSQL
                    Else

                        cbAttachmentsSQL.Checked = False

                        initLVAttachments()
                        dtSource = QueryToDataTable("SELECT ""a"".* " &
                                                           "FROM ""CRAttachments"" ""a"" " &
                                                           "INNER JOIN ""CRExports"" ""e"" " &
                                                           "ON ""e"".""Code"" = ""a"".""CRExportCode"" " &
                                                           "AND ""e"".""Code"" = " & CInt(ExportCode), AdocnParams, "CRAttachments")


                        For Each rowSource In dtSource.Rows
                            Dim cPathFile As String = rowSource("FilePath").ToString()
                            AddAttachmentToListView(lvExpAttachment, cPathFile, 1)

                        Next

                    End If
                Catch ex As Exception
                    Throw New Exception("Erreur lors du chargement des pièces jointes : " & ex.Message, ex)

                End Try

                Try

                    ' The history tab is refreshed by calling the menu handler directly with
                    ' Nothing arguments.
                    ActualiserToolStripMenuItem_Click(Nothing, Nothing)

                Catch ex As Exception
                    Throw New Exception("Erreur lors du chargement de l'historique : " & ex.Message, ex)
                End Try
            End If

        Catch ex As Exception
            pWait.Close()
            MsgBox("selectedExport : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Empties the value column of every row in dgvParams. cbIfRow is forced on during the clear
    ''' and then restored, so the checkbox has the same state after the call as before it. Errors
    ''' are shown rather than thrown.
    ''' </summary>
    Private Sub initParams()
        Try

            Dim bOldCheck = cbIfRow.Checked

            cbIfRow.Checked = True

            For Each row As DataGridViewRow In dgvParams.Rows
                row.Cells(1).Value = ""

            Next
            cbIfRow.Checked = bOldCheck



        Catch ex As Exception


            MsgBox("InitParamsRPT : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the form for a new export. Unlike the no-selection branch of selectedExport, it
    ''' ticks cbIfRow and rebuilds the parameter grid with export code -1. It also leaves the
    ''' attachments, recovery settings and history untouched.
    ''' </summary>
    Private Sub initExport()
        Try

            tbExportName.Text = ""

            cbIfRow.Checked = True

            cbParamSQL.Checked = False
            tbParamsSQL.Text = ""

            LoadRPTParams(-1, dgvParams, tvTache, AdocnParams, 1)
            initParams()

            initUsersSAP()

            initExternalEmails()

            cbEmailSQL.Checked = False
            tbEmailsSQL.Text = ""
            tbMailExp.Text = ""
            tbMailSubject.Text = ""
            tbMailBody.Text = ""
            cbForceBodyHTML.Checked = False
            cbBodyEncodingHTML.Checked = False

            rbPDF.Checked = True
            tbFicPath.Text = ""
            tbFicName.Text = ""
            mtbRefreshHTML.Text = ""
            tbHTML_URL.Text = ""

            cbPrint.Checked = False

            cbPrinter.Text = ""
            mtbNbPrint.Text = ""

            cbScriptOnSuccess.Checked = False
            tbScriptOnSuccess.Text = ""

            cbScriptOnError.Checked = False
            tbScriptOnError.Text = ""

        Catch ex As Exception

            MsgBox("initExport : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Switches between grid parameters and a selection query. Unticking makes the grid editable
    ''' with a white value column, then disables and empties the query box, so any typed query is
    ''' lost. Ticking disables the grid, paints its value column like the name column, clears the
    ''' grid selection and enables the query box.
    ''' </summary>
    Private Sub cbParamSQL_CheckedChanged(sender As Object, e As EventArgs) Handles cbParamSQL.CheckedChanged
        Try
            If cbParamSQL.Checked = False Then
                dgvParams.Enabled = True
                dgvParams.Columns(1).DefaultCellStyle.BackColor = Color.White

                tbParamsSQL.Enabled = False
                tbParamsSQL.Text = ""

            Else
                dgvParams.Enabled = False
                dgvParams.Columns(1).DefaultCellStyle.BackColor = dgvParams.Columns(0).DefaultCellStyle.BackColor
                dgvParams.ClearSelection()


                tbParamsSQL.Enabled = True
            End If
        Catch ex As Exception


            MsgBox("cbParamSQL_CheckedChanged : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
