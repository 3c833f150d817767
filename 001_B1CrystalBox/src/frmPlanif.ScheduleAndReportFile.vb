' Moves planning and report-file settings between the form's controls and the parameters database,
' and registers an alert query in the connected SAP Business One company. The task tree drives
' everything: node names carry a prefix and a numeric code ("T" task, "P" planning, "F" report
' file), and level plus ImageIndex tell the node kinds apart. selectedPlanif and selectedCRFile
' fill the controls from ADO recordsets for the selected node. LoadInPlanif validates those
' controls and copies them back into a clsPlanif. LoadFichiersPlanif must bind the sequence grid's
' file column before initExportDgvSeq binds each row's export cell.
Imports B1_CrystalBox_Tools.clsPlanif
Imports IXVINOR_ClassLib.ADOTools
Imports ADODB
Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports LorriNo
Imports LorriNo.SBOTools

Partial Public Class frmPlanif
    Inherits System.Windows.Forms.Form

#Region "Planif"
    ''' <summary>
    ''' Returns checkError as soon as one field fails, after showing a message and colouring that
    ''' control red. Each field that passes gets BackColor Nothing, which clears any red left by an
    ''' earlier attempt. Conversion failures such as non-numeric text are rethrown with the method
    ''' name as a prefix.
    ''' </summary>
    Private Function LoadInPlanif(ByRef pPlanif As B1_CrystalBox_Tools.clsPlanif) As enRet
        Try
            'Interval / Planif
            pPlanif.ExecMode = IIf(rbInterval.Checked, 1, 2)

            ' ExecMode 1 is a fixed interval (Value1 plus UnitValue1), and 2 is a calendar plan
            ' (EachMode, Value2, weekdays, Hour2).
            Select Case pPlanif.ExecMode
                Case 1
                    'Value1
                    If CInt(IIf(mtbValue1.Text = "", "-1", mtbValue1.Text)) > 0 Then
                        ' A blank box maps to -1 so it fails the test above. For example, "15"
                        ' passes and is stored as 15, while "0" or "" raises the error.
                        pPlanif.Value1 = CInt(IIf(mtbValue1.Text = "", "-1", mtbValue1.Text))
                        mtbValue1.BackColor = Nothing
                    Else
                        MsgBox("Veuillez saisir un nombre dans l'intervalle régulier.", MsgBoxStyle.Critical)
                        mtbValue1.BackColor = Color.Red
                        Return enRet.checkError
                    End If
                    'UnitValue1
                    If cbUnitValue1.Text <> "" Then
                        pPlanif.UnitValue1 = cbUnitValue1.Text
                        cbUnitValue1.BackColor = Nothing
                    Else
                        MsgBox("Veuillez saisir une unité d'intervalle régulier.", MsgBoxStyle.Critical)
                        cbUnitValue1.BackColor = Color.Red
                        Return enRet.checkError
                    End If
                Case 2
                    ' -1 marks Value1 as unused for calendar plans.
                    pPlanif.Value1 = -1
                    'EachMode
                    Select Case cbEachMode.SelectedItem
                        Case "Une fois"
                            pPlanif.EachMode = enPlanifEachMode.OneShot
                            ' The date is stored as dd/MM/yyyy text, the same format
                            ' selectedPlanif uses to parse it back.
                            pPlanif.Value2 = dtpOneShot.Value.ToString("dd/MM/yyyy")
                        Case "Chaque jour"
                            pPlanif.EachMode = enPlanifEachMode.Day
                        Case "Chaque semaine"
                            pPlanif.EachMode = enPlanifEachMode.Week
                            ' Each weekday flag is written only when at least one box is ticked,
                            ' so an empty week never reaches the planning.
                            If cbLundi.Checked Or cbMardi.Checked Or cbMercredi.Checked Or cbJeudi.Checked Or cbVendredi.Checked Or cbSamedi.Checked Or cbDimanche.Checked Then
                                pPlanif.Monday = cbLundi.Checked
                                pPlanif.Tuesday = cbMardi.Checked
                                pPlanif.Wednesday = cbMercredi.Checked
                                pPlanif.Thursday = cbJeudi.Checked
                                pPlanif.Friday = cbVendredi.Checked
                                pPlanif.Saturday = cbSamedi.Checked
                                pPlanif.Sunday = cbDimanche.Checked
                                gbJours.BackColor = Nothing
                            Else
                                MsgBox("Veuillez cocher au moins un jours dans la semaine.", MsgBoxStyle.Critical)
                                gbJours.BackColor = Color.Red
                                Return enRet.checkError
                            End If
                        Case "Chaque mois"
                            pPlanif.EachMode = enPlanifEachMode.Month
                            'Value2
                            If cbValue2.Text <> "" Then
                                pPlanif.Value2 = cbValue2.Text
                                cbValue2.BackColor = Nothing
                            Else
                                MsgBox("Veuillez saisir le numéro du jour du mois.", MsgBoxStyle.Critical)
                                cbValue2.BackColor = Color.Red
                                Return enRet.checkError
                            End If
                        Case Else
                            MsgBox("Veuillez sélectionner la méthode de planification.", MsgBoxStyle.Critical)
                            cbEachMode.BackColor = Color.Red
                            Return enRet.checkError
                    End Select
                    ' Reached only when a valid mode was chosen, because the Case Else branch
                    ' returns first.
                    cbEachMode.BackColor = Nothing
                    'Hour2
                    Dim spTime As String = mtbHour2.Text
                    ' Only the minutes part is checked. For example, "08:30" builds today's date
                    ' at 08:30:00, and both parts go through implicit conversion to Integer.
                    If spTime.Split(":")(1) <> "" Then
                        pPlanif.Hour2 = New Date(Now.Year, Now.Month, Now.Day, spTime.Split(":")(0), spTime.Split(":")(1), 0)
                        mtbHour2.BackColor = Nothing
                    Else
                        MsgBox("Veuillez saisir une heure pour la méthode de planification.", MsgBoxStyle.Critical)
                        mtbHour2.BackColor = Color.Red
                        Return enRet.checkError
                    End If
            End Select

            ' The table is created once, with one String column per grid column, and reused on
            ' later calls.
            If pPlanif.Seq Is Nothing Then
                pPlanif.Seq = New DataTable
                'Mise à jour du datatabale
                For Each col As DataGridViewColumn In dgvSeq.Columns
                    pPlanif.Seq.Columns.Add(col.Name, GetType(String))
                Next
            End If
            ' Clearing first makes Seq mirror the current grid rather than accumulate rows across
            ' calls.
            pPlanif.Seq.Rows.Clear()

            If cbSeq.Checked = True Then
                For Each dgvSeqRow As DataGridViewRow In dgvSeq.Rows
                    If dgvSeqRow.Cells(0).Value IsNot Nothing Then
                        ' Takes file code, export code and delay from the first three grid
                        ' columns. Rows whose file cell is empty, such as the grid's blank entry
                        ' row, are skipped.
                        Dim row As Object() = {dgvSeqRow.Cells(0).Value, dgvSeqRow.Cells(1).Value, dgvSeqRow.Cells(2).Value}
                        pPlanif.Seq.Rows.Add(row)
                    Else
                        Continue For
                    End If
                Next
            End If

            Return enRet.ok
        Catch ex As Exception
            Throw New Exception("LoadInPlanif : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs on tree selection. A level-1 node with image 1 is a planning whose code follows the "P"
    ''' prefix. Any other node resets the controls to an empty interval planning.
    ''' </summary>
    Private Sub selectedPlanif()
        Try
            If tvTache.SelectedNode.Level = 1 And tvTache.SelectedNode.ImageIndex = 1 Then
                Dim Rs As New Recordset
                ' CLng turns the code into a number, so only a numeric value reaches the SQL text.
                Dim RQ As String = "SELECT * FROM ""Planifications"" WHERE ""Code"" = " & CLng(tvTache.SelectedNode.Name.Replace("P", ""))
                Rs.Open(RQ, AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                'Planif
                Select Case Rs.Fields("ExecMode").Value
                    Case "1"
                        'Interval
                        mtbValue1.Enabled = True
                        cbUnitValue1.Enabled = True
                        cbEachMode.Enabled = False
                        cbValue2.Enabled = False
                        dtpOneShot.Enabled = False
                        mtbHour2.Enabled = False
                        ' Calls the dropdown handler directly so the unit list is filled before
                        ' its text is set.
                        cbUnitValue1_DropDown(Nothing, Nothing)
                        rbInterval.Checked = True
                        mtbValue1.Text = Rs.Fields("Value1").Value.ToString
                        cbUnitValue1.Text = Rs.Fields("UnitValue1").Value.ToString
                        cbEachMode.Text = ""
                        dtpOneShot.Value = Now
                        cbValue2.Text = ""
                        mtbHour2.Text = ""
                    Case "2"
                        'Planif
                        mtbValue1.Enabled = False
                        cbUnitValue1.Enabled = False
                        cbEachMode.Enabled = True
                        cbValue2.Enabled = True
                        dtpOneShot.Enabled = True
                        mtbHour2.Enabled = True
                        rbPlanif.Checked = True
                        cbEachMode_DropDown(Nothing, Nothing)
                        ' The stored EachMode doubles as the combobox index. Given the cases below
                        ' (0 once, 1 daily, 2 weekly, 3 monthly), the dropdown items must keep
                        ' that order.
                        cbEachMode.SelectedIndex = Rs.Fields("EachMode").Value
                        mtbHour2.Text = Format(CDate(Rs.Fields("Hour2").Value), "HH:mm")
                        'EachMode
                        Select Case Rs.Fields("EachMode").Value
                            Case "0"
                                'Une fois
                                dtpOneShot.Value = Date.ParseExact(Rs.Fields("Value2").Value, "dd/MM/yyyy", Nothing)
                            Case "1"
                                'chaque jour
                            Case "2"
                                'Chaque semaine
                                cbLundi.Checked = Rs.Fields("Monday").Value
                                cbMardi.Checked = Rs.Fields("Tuesday").Value
                                cbMercredi.Checked = Rs.Fields("Wednesday").Value
                                cbJeudi.Checked = Rs.Fields("Thursday").Value
                                cbVendredi.Checked = Rs.Fields("Friday").Value
                                cbSamedi.Checked = Rs.Fields("Saturday").Value
                                cbDimanche.Checked = Rs.Fields("Sunday").Value
                            Case "3"
                                'Chaque mois
                                cbValue2_DropDown(Nothing, Nothing)
                                cbValue2.SelectedItem = Rs.Fields("Value2").Value
                        End Select

                        mtbValue1.Text = ""
                        cbUnitValue1.Text = ""
                End Select
                Rs.Close()

                'Séquences
                dgvSeq.Rows.Clear()
                ' The join pulls each sequence step with its export, that export's file code and
                ' names, limited to the selected planning.
                Rs.Open("SELECT s.*, e.""CRFileCode"", e.""Name"" AS ""NameExport"", f.""Name"" AS ""NameFile"" FROM ""Sequences"" s INNER JOIN ""CRExports"" e ON e.""Code"" = s.""CRExportCode"" AND s.""PlanifCode"" = " & CLng(tvTache.SelectedNode.Name.Replace("P", "")) & " INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode""", AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                If Not Rs.EOF Then
                    cbSeq.Checked = True
                    'Remplir le dgv avec les fichiers
                    LoadFichiersPlanif()
                    While Not Rs.EOF
                        'Ajouter la ligne CRF
                        Dim row As Object() = {Rs.Fields("CRFileCode").Value, "", Rs.Fields("Delays").Value}

                        ' The export cell starts empty ("") and the delay is written straight into
                        ' the third cell.
                        dgvSeq.Rows.Add(row)
                        'Remplir la combobox Exports de la ligne
                        initExportDgvSeq(dgvSeq.Rows.Count - 2, 0)
                        'Sélectionner la ligne avec la valeur Code
                        dgvSeq.Rows.Item(dgvSeq.Rows.Count - 2).Cells(1).Value = Rs.Fields("CRExportCode").Value
                        'Délay déja dans la cellule
                        Rs.MoveNext()
                    End While
                Else
                    cbSeq.Checked = False
                    dgvSeq.Rows.Clear()
                End If
                Rs.Close()
                Rs = Nothing
            Else
                mtbValue1.Enabled = True
                cbUnitValue1.Enabled = True
                cbEachMode.Enabled = False
                cbValue2.Enabled = False
                dtpOneShot.Enabled = False
                mtbHour2.Enabled = False
                cbUnitValue1_DropDown(Nothing, Nothing)
                rbInterval.Checked = True
                mtbValue1.Text = ""
                cbUnitValue1.Text = ""
                cbEachMode.Text = ""
                dtpOneShot.Value = Now
                cbValue2.Text = ""
                mtbHour2.Text = ""
                cbSeq.Checked = False
                dgvSeq.Rows.Clear()
            End If
        Catch ex As Exception
            ' Errors are shown with their stack trace and not rethrown, so a failed load leaves
            ' the controls partly filled.
            MsgBox("selectedPlanif : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks among the children of task node "T" &amp; CodeTache, where ImageIndex 2 marks a report
    ''' file.
    ''' </summary>
    Private Function getLastPlanifNode(ByVal CodeTache As String) As TreeNode
        Try
            Dim KeyTache As String = "T" & CodeTache

            For i = 0 To tvTache.Nodes(KeyTache).Nodes.Count - 1
                If tvTache.Nodes(KeyTache).Nodes(i).ImageIndex = 2 Then
                    ' Returns the node just before the first child with image 2, or Nothing
                    ' when the task has no planning before its files.
                    Return If(i = 0, Nothing, tvTache.Nodes(KeyTache).Nodes(i - 1))
                End If
            Next

            ' With no file children, the last child is the last planning, or Nothing when the task
            ' has no children.
            Return tvTache.Nodes(KeyTache).LastNode
        Catch ex As Exception
            MsgBox("getLastPlanifNode : " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets only the interval fields and the sequence grid. The calendar controls keep their
    ''' values.
    ''' </summary>
    Private Sub initPlannif()
        Try
            rbInterval.Checked = True
            mtbValue1.Text = ""
            cbUnitValue1.Text = ""
            dgvSeq.Rows.Clear()
            cbSeq.Checked = False
        Catch ex As Exception
            MsgBox("initPlannif : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the sequence grid's first column to the report files of the task that owns the
    ''' selected node. Errors are rethrown with the method name as a prefix.
    ''' </summary>
    Private Sub LoadFichiersPlanif()
        Try
            Dim cbCol As DataGridViewComboBoxColumn
            cbCol = dgvSeq.Columns(0)

            'Trouver le Code Tache en fonction du TVNode selectionné
            Dim CodeTache As String = ""
            ' A level-0 node is the task itself. Deeper nodes use their parent's name, which
            ' assumes a level-1 selection.
            If tvTache.SelectedNode.Level = 0 Then
                CodeTache = tvTache.SelectedNode.Name.Replace("T", "")
            Else
                CodeTache = tvTache.SelectedNode.Parent.Name.Replace("T", "")
            End If

            Dim Liste As New DataTable
            Liste = QueryToDataTable("SELECT ""Code"", ""Name"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & CLng(CodeTache), AdocnParams, "")

            For i = 0 To Liste.Rows.Count - 1
                ' Keeps only the file name for display. For example, "\\SRV\Etats\ventes.rpt"
                ' shows as "ventes.rpt", while the Code value is unchanged.
                Liste.Rows(i).Item("Name") = Liste.Rows(i).Item("Name").ToString.Split("\").Last
            Next

            cbCol.DataSource = Liste
            cbCol.DisplayMember = "Name"
            cbCol.ValueMember = "Code"
        Catch ex As Exception
            Throw New Exception("LoadFichiersPlanif : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only column 0 (the file) matters. iRow must be a real row, so header events with -1 are
    ''' ignored.
    ''' </summary>
    Private Sub initExportDgvSeq(ByVal iRow As Integer, ByVal iCol As Integer)
        Try
            'Lancé si on change le fichier CRF
            If iRow >= 0 And iCol = 0 Then
                'Trouver les exports du fichier du CRF Item de la ligne iRow (dgvSeq.Rows.Item(iRow).Cells(0))

                'Stoquer la cellule dgvSeq.Rows.Item(iRow).Cells(1) dans cbCell
                Dim cbCell As DataGridViewComboBoxCell
                ' The data source is set on this one cell, not on the column, so each row lists
                ' only the exports of its own file.
                cbCell = dgvSeq.Rows.Item(iRow).Cells(1)

                Dim Liste As New DataTable
                ' An empty file cell makes ToString fail, and the error is rethrown with the
                ' method name as a prefix.
                Liste = QueryToDataTable("SELECT ""Code"", ""Name"" FROM ""CRExports"" WHERE ""CRFileCode"" = " & CLng(dgvSeq.Rows.Item(iRow).Cells(0).Value.ToString), AdocnParams, "")

                cbCell.DataSource = Liste
                cbCell.DisplayMember = "Name"
                cbCell.ValueMember = "Code"
            End If
        Catch ex As Exception
            Throw New Exception("initExportDgvSeq : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "CRFile"
    ''' <summary>
    ''' Shows the full stored path of the report file tied to the selected node, and clears it for a
    ''' task node.
    ''' </summary>
    Private Sub selectedCRFile()
        Try
            Dim Rs As New Recordset

            Select Case tvTache.SelectedNode.Level
                Case 0
                    'Tache
                    tbCRFile.Text = ""
                Case 1
                    ' At level 1, only file nodes (image 2) are handled. Planning nodes leave the
                    ' text box as it was.
                    If tvTache.SelectedNode.ImageIndex = 2 Then
                        'CRFile
                        Dim RQ As String = "SELECT f.* FROM ""CRFiles"" f INNER JOIN ""Tasks"" t ON t.""Code"" = f.""TaskCode"" AND f.""Code"" = " & CLng(tvTache.SelectedNode.Name.Replace("F", "")) & " AND t.""Code"" = " & CLng(tvTache.SelectedNode.Parent.Name.Replace("T", ""))
                        Rs.Open(RQ, AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                        tbCRFile.Text = Rs.Fields("Name").Value
                        Rs.Close()
                    End If
                ' A level-2 node sits under a file node, so the file code comes from its parent
                ' and the task code from its grandparent.
                Case 2
                    'Planif
                    Dim RQ As String = "SELECT f.* FROM ""CRFiles"" f INNER JOIN ""Tasks"" t ON t.""Code"" = f.""TaskCode"" AND f.""Code""= " & CLng(tvTache.SelectedNode.Parent.Name.Replace("F", "")) & " AND t.""Code"" = " & CLng(tvTache.SelectedNode.Parent.Parent.Name.Replace("T", ""))
                    Rs.Open(RQ, AdocnParams, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                    tbCRFile.Text = Rs.Fields("Name").Value
                    Rs.Close()
            End Select
            Rs = Nothing
        Catch ex As Exception
            MsgBox("selectedCRFile : " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file dialog on the current path, or on the local machine's UNC root when none is
    ''' set.
    ''' </summary>
    Private Sub bParRPT_Click(sender As Object, e As EventArgs) Handles bParRPT.Click
        If tbCRFile.Text <> "" Then
            OFD_RPT.InitialDirectory = tbCRFile.Text
            OFD_RPT.FileName = tbCRFile.Text
        Else
            OFD_RPT.InitialDirectory = "\\" & My.Computer.Name
            OFD_RPT.FileName = "ExempleFichierRPT.rpt"
        End If
        OFD_RPT.Filter = "Etats Crystal Reports (*.rpt)|*.rpt|Tous (*.*)|*.*"
        OFD_RPT.Title = "Sélectionnez le modèle d'édition à utiliser ..."

        If OFD_RPT.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso OFD_RPT.FileName <> "" Then
            'ATENTION : Le dossier de sauvegadre des fichiers RPT assossier au plannings doit être accessible par le compte de service du service B1-CrystalBox
            '           Un dossier réseau DOIT ETRE SOUS LE NOM   '\\SERVER\DossierReseau\FileRPT ET NON Z:\DOSSIER\FileRPT' qui n'est pas accessible par les comptes services

            Dim FichierRPTChosen As String = OFD_RPT.FileName
            ' Both branches keep the chosen path. A path without the "\\" prefix only raises a
            ' warning and is still accepted.
            If FichierRPTChosen.StartsWith("\\") Then
                tbCRFile.Text = FichierRPTChosen
            Else
                MsgBox("ATTENTION : Le chemin spécifié ne semble pas être un chemin vers un dossier réseau." & vbNewLine & "Le chemin devrait commencer par '\\' (Ex:'\\SERVSAP\CRB1-CrystalBox').", MsgBoxStyle.Exclamation)
                tbCRFile.Text = FichierRPTChosen
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the task's last child node. A task with no children makes the index -1 fail, which
    ''' shows a message and returns Nothing.
    ''' </summary>
    Private Function getLastCRFileNode(ByVal CodeTache As String) As TreeNode
        Try
            Dim KeyTache As String = "T" & CodeTache
            Return tvTache.Nodes(KeyTache).Nodes(tvTache.Nodes(KeyTache).Nodes.Count - 1)
        Catch ex As Exception
            MsgBox("getLastCRFile : " & ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Private Sub initFichier()
        Try
            tbCRFile.Text = ""
        Catch ex As Exception
            MsgBox("initFichier : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Alerte"
    ''' <summary>
    ''' An empty CnxName only disconnects the current company. Any failure is rethrown with the
    ''' connection name in the message.
    ''' </summary>
    Public Sub ConnectSBO(ByVal CnxName As String)

        Try
            Dim Rs As New Recordset

            If CnxName <> "" Then
                Dim settings As IXVINOR_GeneralServiceSettings.clsGeneralSetting = GetGeneralSetting()

                'Alerte
                If oComp Is Nothing Then
                    oComp = New SAPbobsCOM.Company
                End If

                ' Reconnects when the configured database differs from the one currently open.
                ' Otherwise it reconnects only if the link has dropped.
                If settings.DBItem(CnxName).P_SERVEUR_DB <> oComp.CompanyDB Then
                    If oComp.Connected Then
                        oComp.Disconnect()
                    End If

                    oComp = New SAPbobsCOM.Company

                    oComp = settings.DBItem(CnxName).GetDICompany(Nothing, True)

                    If Not oComp.Connected Then
                        ' Connect returns an integer code. Any nonzero value counts as True here
                        ' and raises the last error description.
                        If oComp.Connect Then
                            Throw New Exception(oComp.GetLastErrorDescription)
                        End If
                    End If
                ElseIf Not oComp.Connected Then
                    oComp = New SAPbobsCOM.Company

                    oComp = settings.DBItem(CnxName).GetDICompany(Nothing, True)

                    If Not oComp.Connected Then
                        If oComp.Connect Then
                            Throw New Exception(oComp.GetLastErrorDescription)
                        End If
                    End If
                End If

                Dim tabDB As New Collection

                ' Collects the names of every configured connection that points at the same
                ' company database as the open one.
                For i = 0 To settings.DBCount - 1
                    If settings.DBItem(i).P_SERVEUR_DB = oComp.CompanyDB Then
                        tabDB.Add(settings.DBItem(i).name)
                    End If
                Next

                ' The query lists today's export logs for exports whose DB is one of the collected
                ' names, labelled as task -> file -> export.
                Dim rq As String = "SELECT t.""Name"" + ' -> ' + f.Name + ' -> ' + e.Name AS 'Export utilisé', l.ExportDateTime, l.Commande, l.Details FROM [IXVINOR_CrystalParams].dbo.Logs l INNER JOIN [IXVINOR_CrystalParams].dbo.CRExports e ON e.Code = l.CRExportCode AND e.DB IN ("
                For j As Integer = 0 To tabDB.Count - 1
                    If j <> 0 Then
                        rq = rq & ", "
                    End If
                    ' Collection items start at index 1, hence j + 1. Quotes are doubled, so names
                    ' A and O'B give ('A', 'O''B').
                    rq = rq & "'" + CStr(tabDB.Item(j + 1)).Replace("'", "''") + "'"
                Next
                rq = rq & ") AND CAST(l.ExportDateTime AS DATE) = CAST(GETDATE() AS DATE) " &
                    "INNER JOIN [IXVINOR_CrystalParams].dbo.CRFiles f ON f.Code = e.CRFileCode " &
                    "INNER JOIN [IXVINOR_CrystalParams].dbo.Tasks t ON t.Code = f.TaskCode"

                ' Assigns the shared SBOcomp before the SBOTools call, which then works against
                ' this connection.
                SBOcomp = oComp

                ' A nonzero result means the saved query could not be created, and that becomes an
                ' exception.
                If SBOTools.CheckFormatedSearch("OPT1_B1-CrystalBox", "ALERTE -> Erreurs d'exports du jour", rq, Nothing, Nothing, "-1", Nothing, False) <> 0 Then
                    Throw New Exception("Impossible de créer la requête 'ALERTE -> Erreurs d'exports du jour'")
                End If

            Else
                oComp.Disconnect()
            End If
            Rs = Nothing
        Catch ex As Exception
            Throw New Exception("Connexion '" & CnxName & "' non établie (" & ex.Message & ")")
        End Try
    End Sub
#End Region

End Class
