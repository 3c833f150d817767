' Runs the scheduling form's startup and its "new item" buttons. On load it checks the licence,
' sets up the shared B1CrystalBox_Tools state and connection, fills the printer, database, e-mail
' and tree controls, then copies the SMTP settings from GlobalGetSetting into the ParamsSMTP table
' through AdocnParams. Each New handler first calls bEnr_Click with the edit in progress. It then
' moves the tvTache selection up to the node the new item hangs under and shows one of gbTache,
' gbPlanif, gbFile or gbExport. Last, it sets the button states and relabels bEnr as "<--
' Ajouter". The task and schedule handlers raise jetonEnCours while they work and clear it on
' every exit path.
Imports LorriNo
Imports LorriNo.LicenseLib
Imports IXVINOR_ClassLib.Objets
Imports B1_CrystalBox_Tools

Partial Public Class frmPlanif
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clicking the form background clears jetonEnCours, the same state the New handlers leave it
    ''' in when they finish.
    ''' </summary>
    Private Sub frmPlanif_Click(sender As Object, e As EventArgs) Handles Me.Click
        jetonEnCours = False
    End Sub

    Private Sub frmPlanif_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

    End Sub

    Private Sub frmPlanif_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The licence is read from registry storage. An invalid licence only warns and loading
        ' goes on, with LicForReadingCnx left unchanged. Only a valid licence sets it from the
        ' READING_CONN option.
        If LicenseLib.CheckLicense(en_StorageType.Registre) <> enLicenseStatut.Valid Then
            MsgBox("Veuillez vérifier votre licence B1-CrystalBox")
        Else
            B1CrystalBox_Tools.LicForReadingCnx = LicenseLib.Options.Contains("READING_CONN")
        End If

        B1CrystalBox_Tools.Init()

        ' Close is requested when no parameter connection comes back, but the rest of this handler
        ' still runs afterwards.
        If B1CrystalBox_Tools.ConnectDBParams() Is Nothing Then [Close]()

        ' When CheckAliasExports returns True, the shared alias message held by clsExport is shown
        ' once at startup.
        If B1CrystalBox_Tools.CheckAliasExports Then MsgBox(clsExport.strMessageAliasGlobal)

        ' Both calls use B1CrystalBox_Tools.AdocnParams, so they run after ConnectDBParams;
        ' LoadParams' Boolean result is not checked here.
        LoadParams()
        SaveParamsSMTPRegToBDD()

        tvTache.Focus()
    End Sub

    ''' <summary>
    ''' Fills every parameter control from the shared tools. Any exception in the sequence stops the
    ''' remaining steps, shows the message with its stack trace and returns False; otherwise it
    ''' returns True.
    ''' </summary>
    Private Function LoadParams() As Boolean
        Try
            ' The connection-type label and combo are usable only when the licence grants
            ' READING_CONN.
            If B1CrystalBox_Tools.LicForReadingCnx Then
                lCnxType.Enabled = True
                cbCnxType.Enabled = True
            Else
                lCnxType.Enabled = False
                cbCnxType.Enabled = False
            End If

            ' The connection type is reset to "Principale" on every load, whether or not the combo
            ' is enabled.
            cbCnxType.Text = "Principale"

            loadPrinter()
            loadCnx()
            ' The -1 first argument and the Planif form tag are passed as-is to the shared e-mail
            ' loader, which fills dgvemail.
            B1CrystalBox_Tools.LoadExternalEmail(-1, dgvemail, B1CrystalBox_Tools.AdocnParams, B1CrystalBox_Tools.enFormManager.Planif)

            refreshTree()
            cbService_ExeInThread.Checked = B1CrystalBox_Tools.IsExeInThread()
            Return True
        Catch ex As Exception
            MsgBox("LoadParams : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Printer list loading is left to the shared helper for the Planif form; a failure only shows
    ''' a message and does not stop LoadParams.
    ''' </summary>
    Private Sub loadPrinter()
        Try

            ' Rafraichissement de la liste
            B1CrystalBox_Tools.cbPrinter_DropDown(cbPrinter, B1CrystalBox_Tools.enFormManager.Planif)
        Catch ex As Exception
            MsgBox("LoadPrinter : " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds cbDatabase from the general settings while keeping the user's pick by name.
    ''' Example: with "DB2" selected and the settings listing DB1 and DB2, the list is refilled with
    ''' both and "DB2" is selected again.
    ''' </summary>
    Private Sub loadCnx()
        Try
            Dim XItem As String = ""

            ' Recuperer la valeur en cours
            If cbDatabase.SelectedItem IsNot Nothing Then XItem = CStr(cbDatabase.SelectedItem)

            ' Vider la liste
            cbDatabase.Items.Clear()

            ' Remplir la liste
            Try

                ' The inner Try swallows any failure while reading the settings, so the combo may
                ' stay empty or partly filled and the reselection below still runs.
                Dim oS As IXVINOR_GeneralServiceSettings.clsGeneralSetting = B1_CrystalBox_Tools.B1CrystalBox_Tools.GetGeneralSetting
                For index As Integer = 0 To oS.DBCount - 1
                    cbDatabase.Items.Add(oS.DBItem(index).name)
                Next
            Catch ex As Exception

            End Try

            ' Resélectionner le choix en cours
            If XItem <> "" Then
                cbDatabase.SelectedItem = XItem
            End If

        Catch ex As Exception
            MsgBox("loadCnx : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the SMTP settings into the single ParamsSMTP configuration row. It first counts the
    ''' rows: with zero rows it builds an INSERT, otherwise an UPDATE of the row whose Code is 1.
    ''' Each value comes from GlobalGetSetting, with the literal default used when the setting is
    ''' absent.
    ''' </summary>
    Private Sub SaveParamsSMTPRegToBDD()
        Dim Req As String

        Dim rs As New ADODB.Recordset
        Try
            ' The count is aliased as Code so the field can be read by that name below.
            rs.Open("SELECT COUNT(""Code"") AS Code FROM ""ParamsSMTP""", B1CrystalBox_Tools.AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            Req = ""
            ' Example: a count of 3 still produces only the UPDATE of Code 1; a count of 0
            ' produces the INSERT.
            If rs.Fields("Code").Value >= 1 Then 'UPDATE
                Req = "UPDATE ""ParamsSMTP"" SET "
                ' Single quotes in the server name are doubled so they stay inside the SQL
                ' literal, for example O'Host becomes O''Host.
                Req += """Server"" = '" + Replace(CStr(GlobalGetSetting("B1-CrystalBox", "Params", "tServeurSMTP", "smtp.mailhost.example")), "'", "''") + "', "
                ' IIf turns the stored Boolean settings into the literal 1 or 0 written to UseSSL
                ' and Auth.
                Req += """UseSSL"" = " + IIf(GlobalGetSetting("B1-CrystalBox", "Params", "cUseSSL", False), "1", "0") + ", "
                Req += """Auth"" = " + IIf(GlobalGetSetting("B1-CrystalBox", "Params", "cSMTPAuth", False), "1", "0") + ", "
                Req += """Login"" = '" & StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tLoginSMTP", ""), False) & "', "
                ' When no password setting exists, the default is StrCrypt of an empty string with
                ' B1CrystalBox_Tools.K; the result then goes through StrClean like the login and
                ' sender.
                Req += """Password"" = '" & StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tPasswordSMTP", StrCrypt("", B1CrystalBox_Tools.K)), False) & "', "
                Req += """Sender"" = '" & StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tExpediteur", "CrystalBox@mailhost.example"), False) & "'"
                Req += " WHERE ""Code"" = 1"
            Else
                ' The INSERT writes the same six columns with the same defaults as the UPDATE
                ' branch and gives no value for Code.
                Req = "INSERT INTO ""ParamsSMTP""(""Server"", ""UseSSL"", ""Auth"", ""Login"", ""Password"", ""Sender"") VALUES('" + Replace(CStr(GlobalGetSetting("B1-CrystalBox", "Params", "tServeurSMTP", "smtp.mailhost.example")), "'", "''") + "', " + IIf(GlobalGetSetting("B1-CrystalBox", "Params", "cUseSSL", False), "1", "0") + ", " + IIf(GlobalGetSetting("B1-CrystalBox", "Params", "cSMTPAuth", False), "1", "0") + ", '" + StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tLoginSMTP", ""), False) + "', '" + StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tPasswordSMTP", StrCrypt("", B1CrystalBox_Tools.K)), False) + "', '" + StrClean(GlobalGetSetting("B1-CrystalBox", "Params", "tExpediteur", "CrystalBox@mailhost.example"), False) + "')"
            End If
            ' The count recordset is closed so the same Recordset object can be reopened to run
            ' the write statement.
            rs.Close()
            rs.Open(Req, B1CrystalBox_Tools.AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

        Catch ex As Exception
            MsgBox("SaveParamsSMTPRegToBDD : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only one search window is kept. An open form named frmSearch is restored from minimized and
    ''' brought forward; a new one, given this form, is created only when none is found.
    ''' </summary>
    Private Sub bSearch_Click(sender As Object, e As EventArgs) Handles bSearch.Click
        Dim ChildFormFound As Boolean

        For Each wndForm As Form In My.Application.OpenForms

            If wndForm.Name = "frmSearch" Then
                ChildFormFound = True
                If wndForm.Visible Then wndForm.Activate()
                If wndForm.WindowState = FormWindowState.Minimized Then
                    wndForm.WindowState = FormWindowState.Normal
                End If
                wndForm.Show()
            End If
        Next

        If Not ChildFormFound Then
            Dim frm As New frmSearch(Me)
            frm.Show()
        End If

    End Sub

    ''' <summary>
    ''' The bEnr label is set before bEnr_Click runs, and here the sender is Nothing, while the
    ''' other New handlers pass New Object.
    ''' </summary>
    Private Sub bNewTache_Click(sender As System.Object, e As System.EventArgs) Handles bNewTache.Click
        Try
            jetonEnCours = True
            bEnr.Text = "<-- Ajouter"
            bEnr_Click(Nothing, Nothing)

            refreshTree()

            ' Only the task panel is shown, and New Export stays disabled until a file level is
            ' chosen.
            gbTache.Visible = True
            gbPlanif.Visible = False
            gbFile.Visible = False
            gbExport.Visible = False

            bNewTache.Enabled = True
            bNewPlanif.Enabled = True
            bNewFichier.Enabled = True
            bNewExport.Enabled = False

            tbTasksName.Text = ""
            ' A new task starts with an empty name and a timeout of 60.
            mtbTimeOut.Text = "60"

            jetonEnCours = False
        Catch ex As Exception
            ' Errors here are swallowed without a message; only the flag is reset.
            jetonEnCours = False
        End Try
    End Sub

    ''' <summary>
    ''' A schedule must belong to a task. A selected node at level 1 or 2 is moved up to its level-0
    ''' ancestor, for example a level-2 node becomes SelectedNode.Parent.Parent. With no selection,
    ''' the schedule is allowed only while the task panel is showing.
    ''' </summary>
    Private Sub bNewPlanif_Click(sender As System.Object, e As System.EventArgs) Handles bNewPlanif.Click
        Try
            jetonEnCours = True

            bEnr_Click(New Object, Nothing)

            If tvTache.SelectedNode IsNot Nothing Then
                Select Case tvTache.SelectedNode.Level
                    Case 0 To 2
                        Select Case tvTache.SelectedNode.Level
                            Case 1
                                tvTache.SelectedNode = tvTache.SelectedNode.Parent
                            Case 2
                                tvTache.SelectedNode = tvTache.SelectedNode.Parent.Parent
                        End Select


                        gbTache.Visible = False
                        gbPlanif.Visible = True
                        gbFile.Visible = False
                        gbExport.Visible = False

                        initPlannif()

                        bNewTache.Enabled = True
                        bNewPlanif.Enabled = True
                        bNewFichier.Enabled = True
                        bNewExport.Enabled = False

                        bSup.Enabled = False
                        bDup.Enabled = False
                        bExe.Enabled = False
                    ' A node deeper than level 2 cannot lead to a task, so the throw is caught and
                    ' turned into the error message below.
                    Case Else
                        Throw New Exception
                End Select

            ElseIf gbTache.Visible Then
                gbTache.Visible = False
                gbPlanif.Visible = True
                gbFile.Visible = False
                gbExport.Visible = False

                bNewTache.Enabled = True
                bNewPlanif.Enabled = True
                bNewFichier.Enabled = True
                bNewExport.Enabled = False

                bSup.Enabled = False
                bDup.Enabled = False
                bExe.Enabled = False

                ' In this branch initPlannif runs after the button states are set, the reverse of
                ' the order used in the selected-node branch.
                initPlannif()
            Else
                Throw New Exception
            End If

            bEnr.Text = "<-- Ajouter"

            jetonEnCours = False

        Catch ex As Exception
            jetonEnCours = False
            MsgBox("bNewPlanif_Click : " & vbCrLf & "ERREUR : Vous ne pouvez pas créer de plannification sans être sur une tâche!", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same climb-to-task rule as bNewPlanif but also enables New Export, and it never
    ''' touches jetonEnCours.
    ''' </summary>
    Private Sub bNewFichier_Click(sender As System.Object, e As System.EventArgs) Handles bNewFichier.Click
        Try
            bEnr_Click(New Object, Nothing)

            If tvTache.SelectedNode Is Nothing Then
                If gbTache.Visible Then
                    gbTache.Visible = False
                    gbPlanif.Visible = False
                    gbFile.Visible = True
                    gbExport.Visible = False

                    bNewTache.Enabled = True
                    bNewPlanif.Enabled = True
                    bNewFichier.Enabled = True
                    bNewExport.Enabled = True

                    bSup.Enabled = False
                    bDup.Enabled = False
                    bExe.Enabled = False

                    initFichier()
                Else
                    Throw New Exception
                End If
            Else
                Select Case tvTache.SelectedNode.Level
                    Case 0
                        gbTache.Visible = False
                        gbPlanif.Visible = False
                        gbFile.Visible = True
                        gbExport.Visible = False

                        bNewTache.Enabled = True
                        bNewPlanif.Enabled = True
                        bNewFichier.Enabled = True
                        bNewExport.Enabled = True

                        bSup.Enabled = False
                        bDup.Enabled = False
                        bExe.Enabled = False

                        initFichier()

                    ' A level-1 node is replaced by its parent and a level-2 node by its
                    ' grandparent, so the file is always attached at level 0.
                    Case 1, 2
                        If tvTache.SelectedNode.Level = 1 Then 'Node
                            tvTache.SelectedNode = tvTache.SelectedNode.Parent
                        Else 'SubNode
                            tvTache.SelectedNode = tvTache.SelectedNode.Parent.Parent
                        End If

                        gbTache.Visible = False
                        gbPlanif.Visible = False
                        gbFile.Visible = True
                        gbExport.Visible = False

                        bNewTache.Enabled = True
                        bNewPlanif.Enabled = True
                        bNewFichier.Enabled = True
                        bNewExport.Enabled = True

                        bSup.Enabled = False
                        bDup.Enabled = False
                        bExe.Enabled = False

                        initFichier()

                    Case Else
                        Throw New Exception
                End Select
            End If

            bEnr.Text = "<-- Ajouter"

        Catch ex As Exception
            MsgBox("bNewFichier_Click : " & vbCrLf & "ERREUR : Vous ne pouvez pas créer de fichier sans être sur une tâche!", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' An export needs a level-1 node whose ImageIndex is not 1, or a level-2 node, which is first
    ''' replaced by its level-1 parent. No selection, level 0, deeper levels or ImageIndex 1 all
    ''' throw into the error message.
    ''' </summary>
    Private Sub bNewExport_Click(sender As System.Object, e As System.EventArgs) Handles bNewExport.Click
        Try
            bEnr_Click(New Object, Nothing)

            If tvTache.SelectedNode Is Nothing Then
                Throw New Exception
            End If

            Select Case tvTache.SelectedNode.Level
                Case 1
                    If tvTache.SelectedNode.ImageIndex = 1 Then
                        Throw New Exception
                    Else
                        gbTache.Visible = False
                        gbPlanif.Visible = False
                        gbFile.Visible = False
                        gbExport.Visible = True

                        initExport()

                        bNewTache.Enabled = True
                        bNewPlanif.Enabled = True
                        bNewFichier.Enabled = True
                        bNewExport.Enabled = True

                        bSup.Enabled = False
                        bDup.Enabled = False
                        bExe.Enabled = False
                    End If
                ' The parent's ImageIndex is not checked in this branch.
                Case 2
                    tvTache.SelectedNode = tvTache.SelectedNode.Parent
                    gbTache.Visible = False
                    gbPlanif.Visible = False
                    gbFile.Visible = False
                    gbExport.Visible = True

                    initExport()

                    bNewTache.Enabled = True
                    bNewPlanif.Enabled = True
                    bNewFichier.Enabled = True
                    bNewExport.Enabled = True

                    bSup.Enabled = False
                    bDup.Enabled = False
                    bExe.Enabled = False


                Case Else
                    Throw New Exception
            End Select

            bEnr.Text = "<-- Ajouter"

        Catch ex As Exception
            MsgBox("bNewExport_Click : " & vbCrLf & "ERREUR : Vous ne pouvez pas créer d'export sans être sur un fichier!", MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
