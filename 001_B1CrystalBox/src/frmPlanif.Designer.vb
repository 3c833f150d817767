Partial Class frmPlanif
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPlanif))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim TreeNode6 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Chargement en cours")
        Me.bDemarrer = New System.Windows.Forms.Button()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.cbService_ExeInThread = New System.Windows.Forms.CheckBox()
        Me.bParamsService = New System.Windows.Forms.Button()
        Me.StatutService = New System.Windows.Forms.PictureBox()
        Me.bArreter = New System.Windows.Forms.Button()
        Me.bExeAll = New System.Windows.Forms.Button()
        Me.OutilsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ParamétrageDesConnexionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuitterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FichierToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LicenceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.gbPlanif = New System.Windows.Forms.GroupBox()
        Me.dtpOneShot = New System.Windows.Forms.DateTimePicker()
        Me.dgvSeq = New System.Windows.Forms.DataGridView()
        Me.Fichier = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Export = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Delais = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cbValue2 = New System.Windows.Forms.ComboBox()
        Me.cbSeq = New System.Windows.Forms.CheckBox()
        Me.rbInterval = New System.Windows.Forms.RadioButton()
        Me.mtbValue1 = New System.Windows.Forms.MaskedTextBox()
        Me.rbPlanif = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbUnitValue1 = New System.Windows.Forms.ComboBox()
        Me.mtbHour2 = New System.Windows.Forms.MaskedTextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cbEachMode = New System.Windows.Forms.ComboBox()
        Me.gbJours = New System.Windows.Forms.GroupBox()
        Me.cbDimanche = New System.Windows.Forms.CheckBox()
        Me.cbSamedi = New System.Windows.Forms.CheckBox()
        Me.cbVendredi = New System.Windows.Forms.CheckBox()
        Me.cbJeudi = New System.Windows.Forms.CheckBox()
        Me.cbMercredi = New System.Windows.Forms.CheckBox()
        Me.cbMardi = New System.Windows.Forms.CheckBox()
        Me.cbLundi = New System.Windows.Forms.CheckBox()
        Me.tbTasksName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.gbExport = New System.Windows.Forms.GroupBox()
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.tbParamsSQL = New System.Windows.Forms.TextBox()
        Me.cbParamSQL = New System.Windows.Forms.CheckBox()
        Me.dgvParams = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.cbIfRow = New System.Windows.Forms.CheckBox()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.dgvUsersSAP = New System.Windows.Forms.DataGridView()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.email_cc = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.email_cci = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.tbMailBody = New System.Windows.Forms.TextBox()
        Me.cbBodyEncodingHTML = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbForceBodyHTML = New System.Windows.Forms.CheckBox()
        Me.tbMailExp = New System.Windows.Forms.TextBox()
        Me.tbMailSubject = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.dgvemail = New System.Windows.Forms.DataGridView()
        Me.emaillabel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.destinataireEmail = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.destinatairecopie = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.destinatairecache = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.tbEmail = New System.Windows.Forms.TextBox()
        Me.bAddEmail = New System.Windows.Forms.Button()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.tbEmailsSQL = New System.Windows.Forms.TextBox()
        Me.cbEmailSQL = New System.Windows.Forms.CheckBox()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel6 = New System.Windows.Forms.TableLayoutPanel()
        Me.rbPDF = New System.Windows.Forms.RadioButton()
        Me.gbSupHTML = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel7 = New System.Windows.Forms.TableLayoutPanel()
        Me.lRefresh1 = New System.Windows.Forms.Label()
        Me.tbHTML_URL = New System.Windows.Forms.TextBox()
        Me.mtbRefreshHTML = New System.Windows.Forms.MaskedTextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lRefresh2 = New System.Windows.Forms.Label()
        Me.rbWord = New System.Windows.Forms.RadioButton()
        Me.tbFicName = New System.Windows.Forms.TextBox()
        Me.rbExcel = New System.Windows.Forms.RadioButton()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.rbRTF = New System.Windows.Forms.RadioButton()
        Me.bParFic = New System.Windows.Forms.Button()
        Me.rbHTML = New System.Windows.Forms.RadioButton()
        Me.rbCSV = New System.Windows.Forms.RadioButton()
        Me.tbFicPath = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.rbExcelWorkbook = New System.Windows.Forms.RadioButton()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel8 = New System.Windows.Forms.TableLayoutPanel()
        Me.cbPrint = New System.Windows.Forms.CheckBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cbPrinter = New System.Windows.Forms.ComboBox()
        Me.mtbNbPrint = New System.Windows.Forms.MaskedTextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.gbAttachmentsSQL = New System.Windows.Forms.GroupBox()
        Me.tbAttachmentsSQL = New System.Windows.Forms.TextBox()
        Me.cbAttachmentsSQL = New System.Windows.Forms.CheckBox()
        Me.gbAttachmentsManual = New System.Windows.Forms.GroupBox()
        Me.lvExpAttachment = New System.Windows.Forms.ListView()
        Me.File = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Path = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.AttachmentDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TableLayoutPanel9 = New System.Windows.Forms.TableLayoutPanel()
        Me.bAttachmentsConsult = New System.Windows.Forms.Button()
        Me.bAttachmentDel = New System.Windows.Forms.Button()
        Me.bAttachmentAdd = New System.Windows.Forms.Button()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cbScriptOnSuccess = New System.Windows.Forms.CheckBox()
        Me.tbScriptOnSuccess = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.cbScriptOnError = New System.Windows.Forms.CheckBox()
        Me.tbScriptOnError = New System.Windows.Forms.TextBox()
        Me.PostExport_cbRecovery = New System.Windows.Forms.CheckBox()
        Me.PostExport_lNbMax = New System.Windows.Forms.Label()
        Me.PostExport_nudNbMax = New System.Windows.Forms.NumericUpDown()
        Me.PostExport_lMailAlert = New System.Windows.Forms.Label()
        Me.PostExport_tMailAlert = New System.Windows.Forms.TextBox()
        Me.PostExport_bInitErrLoop = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.History_dgvGrid = New System.Windows.Forms.DataGridView()
        Me.History_cms_dgv = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ActualiserToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.History_tLog = New System.Windows.Forms.TextBox()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.TableLayoutPanel10 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbCnxType = New System.Windows.Forms.ComboBox()
        Me.tbExportName = New System.Windows.Forms.TextBox()
        Me.lCnxType = New System.Windows.Forms.Label()
        Me.cbDatabase = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.bParRPT = New System.Windows.Forms.Button()
        Me.tbCRFile = New System.Windows.Forms.TextBox()
        Me.ilCnxBase = New System.Windows.Forms.ImageList(Me.components)
        Me.OFD_RPT = New System.Windows.Forms.OpenFileDialog()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.bEnr = New System.Windows.Forms.Button()
        Me.bSup = New System.Windows.Forms.Button()
        Me.bDup = New System.Windows.Forms.Button()
        Me.bExe = New System.Windows.Forms.Button()
        Me.tvTache = New System.Windows.Forms.TreeView()
        Me.TreeView_cms = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ActualiserToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExpandAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CollapseAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.gbTache = New System.Windows.Forms.GroupBox()
        Me.mtbTimeOut = New System.Windows.Forms.MaskedTextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.bSearch = New System.Windows.Forms.Button()
        Me.bNewFichier = New System.Windows.Forms.Button()
        Me.bNewPlanif = New System.Windows.Forms.Button()
        Me.bNewTache = New System.Windows.Forms.Button()
        Me.gbFile = New System.Windows.Forms.GroupBox()
        Me.bNewExport = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.tvTacheWait = New System.Windows.Forms.TreeView()
        Me.OFD_Attachments = New System.Windows.Forms.OpenFileDialog()
        Me.SplitContainerForm1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainerForm2 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainerForm3 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox9.SuspendLayout()
        CType(Me.StatutService, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.gbPlanif.SuspendLayout()
        CType(Me.dgvSeq, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbJours.SuspendLayout()
        Me.gbExport.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.dgvParams, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage8.SuspendLayout()
        CType(Me.dgvUsersSAP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        CType(Me.dgvemail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel5.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.TableLayoutPanel6.SuspendLayout()
        Me.gbSupHTML.SuspendLayout()
        Me.TableLayoutPanel7.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.TableLayoutPanel8.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.gbAttachmentsSQL.SuspendLayout()
        Me.gbAttachmentsManual.SuspendLayout()
        Me.TableLayoutPanel9.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.PostExport_nudNbMax, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.History_dgvGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.History_cms_dgv.SuspendLayout()
        Me.TableLayoutPanel10.SuspendLayout()
        Me.TreeView_cms.SuspendLayout()
        Me.gbTache.SuspendLayout()
        Me.gbFile.SuspendLayout()
        CType(Me.SplitContainerForm1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerForm1.Panel1.SuspendLayout()
        Me.SplitContainerForm1.Panel2.SuspendLayout()
        Me.SplitContainerForm1.SuspendLayout()
        CType(Me.SplitContainerForm2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerForm2.Panel1.SuspendLayout()
        Me.SplitContainerForm2.Panel2.SuspendLayout()
        Me.SplitContainerForm2.SuspendLayout()
        CType(Me.SplitContainerForm3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerForm3.Panel1.SuspendLayout()
        Me.SplitContainerForm3.Panel2.SuspendLayout()
        Me.SplitContainerForm3.SuspendLayout()
        Me.SuspendLayout()
        '
        'bDemarrer
        '
        Me.bDemarrer.Location = New System.Drawing.Point(77, 13)
        Me.bDemarrer.Name = "bDemarrer"
        Me.bDemarrer.Size = New System.Drawing.Size(76, 22)
        Me.bDemarrer.TabIndex = 1
        Me.bDemarrer.Text = "&Démarrer"
        Me.bDemarrer.UseVisualStyleBackColor = True
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.cbService_ExeInThread)
        Me.GroupBox9.Controls.Add(Me.bParamsService)
        Me.GroupBox9.Controls.Add(Me.StatutService)
        Me.GroupBox9.Controls.Add(Me.bDemarrer)
        Me.GroupBox9.Controls.Add(Me.bArreter)
        Me.GroupBox9.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(241, 98)
        Me.GroupBox9.TabIndex = 15
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Service"
        '
        'cbService_ExeInThread
        '
        Me.cbService_ExeInThread.AutoSize = True
        Me.cbService_ExeInThread.Location = New System.Drawing.Point(6, 68)
        Me.cbService_ExeInThread.Name = "cbService_ExeInThread"
        Me.cbService_ExeInThread.Size = New System.Drawing.Size(214, 17)
        Me.cbService_ExeInThread.TabIndex = 14
        Me.cbService_ExeInThread.Text = "Lancement des tâches par des Threads"
        Me.cbService_ExeInThread.UseVisualStyleBackColor = True
        '
        'bParamsService
        '
        Me.bParamsService.Location = New System.Drawing.Point(77, 41)
        Me.bParamsService.Name = "bParamsService"
        Me.bParamsService.Size = New System.Drawing.Size(158, 22)
        Me.bParamsService.TabIndex = 7
        Me.bParamsService.Text = "Paramètres"
        Me.bParamsService.UseVisualStyleBackColor = True
        '
        'StatutService
        '
        Me.StatutService.Image = CType(resources.GetObject("StatutService.Image"), System.Drawing.Image)
        Me.StatutService.Location = New System.Drawing.Point(23, 25)
        Me.StatutService.Name = "StatutService"
        Me.StatutService.Size = New System.Drawing.Size(32, 32)
        Me.StatutService.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.StatutService.TabIndex = 4
        Me.StatutService.TabStop = False
        '
        'bArreter
        '
        Me.bArreter.Location = New System.Drawing.Point(159, 13)
        Me.bArreter.Name = "bArreter"
        Me.bArreter.Size = New System.Drawing.Size(76, 22)
        Me.bArreter.TabIndex = 2
        Me.bArreter.Text = "&Arrêter"
        Me.bArreter.UseVisualStyleBackColor = True
        '
        'bExeAll
        '
        Me.bExeAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExeAll.Location = New System.Drawing.Point(2, 599)
        Me.bExeAll.Name = "bExeAll"
        Me.bExeAll.Size = New System.Drawing.Size(86, 23)
        Me.bExeAll.TabIndex = 115
        Me.bExeAll.Text = "Exécuter tous"
        Me.bExeAll.UseVisualStyleBackColor = True
        Me.bExeAll.Visible = False
        '
        'OutilsToolStripMenuItem
        '
        Me.OutilsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ParamétrageDesConnexionsToolStripMenuItem})
        Me.OutilsToolStripMenuItem.Name = "OutilsToolStripMenuItem"
        Me.OutilsToolStripMenuItem.Size = New System.Drawing.Size(50, 20)
        Me.OutilsToolStripMenuItem.Text = "Outils"
        '
        'ParamétrageDesConnexionsToolStripMenuItem
        '
        Me.ParamétrageDesConnexionsToolStripMenuItem.Name = "ParamétrageDesConnexionsToolStripMenuItem"
        Me.ParamétrageDesConnexionsToolStripMenuItem.Size = New System.Drawing.Size(226, 22)
        Me.ParamétrageDesConnexionsToolStripMenuItem.Text = "Paramétrage des connexions"
        '
        'QuitterToolStripMenuItem
        '
        Me.QuitterToolStripMenuItem.Name = "QuitterToolStripMenuItem"
        Me.QuitterToolStripMenuItem.Size = New System.Drawing.Size(111, 22)
        Me.QuitterToolStripMenuItem.Text = "&Quitter"
        '
        'FichierToolStripMenuItem
        '
        Me.FichierToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.QuitterToolStripMenuItem})
        Me.FichierToolStripMenuItem.Name = "FichierToolStripMenuItem"
        Me.FichierToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.FichierToolStripMenuItem.Text = "Fichier"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.Transparent
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FichierToolStripMenuItem, Me.OutilsToolStripMenuItem, Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1115, 24)
        Me.MenuStrip1.TabIndex = 13
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LicenceToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(24, 20)
        Me.ToolStripMenuItem1.Text = "?"
        '
        'LicenceToolStripMenuItem
        '
        Me.LicenceToolStripMenuItem.Name = "LicenceToolStripMenuItem"
        Me.LicenceToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.LicenceToolStripMenuItem.Text = "Licence"
        '
        'gbPlanif
        '
        Me.gbPlanif.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbPlanif.Controls.Add(Me.dtpOneShot)
        Me.gbPlanif.Controls.Add(Me.dgvSeq)
        Me.gbPlanif.Controls.Add(Me.cbValue2)
        Me.gbPlanif.Controls.Add(Me.cbSeq)
        Me.gbPlanif.Controls.Add(Me.rbInterval)
        Me.gbPlanif.Controls.Add(Me.mtbValue1)
        Me.gbPlanif.Controls.Add(Me.rbPlanif)
        Me.gbPlanif.Controls.Add(Me.Label4)
        Me.gbPlanif.Controls.Add(Me.cbUnitValue1)
        Me.gbPlanif.Controls.Add(Me.mtbHour2)
        Me.gbPlanif.Controls.Add(Me.Label5)
        Me.gbPlanif.Controls.Add(Me.Label6)
        Me.gbPlanif.Controls.Add(Me.Label7)
        Me.gbPlanif.Controls.Add(Me.cbEachMode)
        Me.gbPlanif.Controls.Add(Me.gbJours)
        Me.gbPlanif.Location = New System.Drawing.Point(90, 0)
        Me.gbPlanif.Name = "gbPlanif"
        Me.gbPlanif.Size = New System.Drawing.Size(770, 630)
        Me.gbPlanif.TabIndex = 98
        Me.gbPlanif.TabStop = False
        Me.gbPlanif.Text = "Planification"
        Me.gbPlanif.Visible = False
        '
        'dtpOneShot
        '
        Me.dtpOneShot.Location = New System.Drawing.Point(140, 75)
        Me.dtpOneShot.Name = "dtpOneShot"
        Me.dtpOneShot.Size = New System.Drawing.Size(202, 20)
        Me.dtpOneShot.TabIndex = 4
        Me.dtpOneShot.Visible = False
        '
        'dgvSeq
        '
        Me.dgvSeq.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvSeq.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSeq.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Fichier, Me.Export, Me.Delais})
        Me.dgvSeq.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvSeq.Location = New System.Drawing.Point(20, 297)
        Me.dgvSeq.Name = "dgvSeq"
        Me.dgvSeq.Size = New System.Drawing.Size(744, 331)
        Me.dgvSeq.TabIndex = 94
        Me.dgvSeq.Visible = False
        '
        'Fichier
        '
        Me.Fichier.HeaderText = "Fichier"
        Me.Fichier.Name = "Fichier"
        Me.Fichier.Width = 44
        '
        'Export
        '
        Me.Export.HeaderText = "Export"
        Me.Export.Name = "Export"
        Me.Export.Width = 43
        '
        'Delais
        '
        Me.Delais.HeaderText = "Délai d'attente après exécution"
        Me.Delais.Name = "Delais"
        Me.Delais.Width = 121
        '
        'cbValue2
        '
        Me.cbValue2.Enabled = False
        Me.cbValue2.FormattingEnabled = True
        Me.cbValue2.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "..."})
        Me.cbValue2.Location = New System.Drawing.Point(140, 90)
        Me.cbValue2.Name = "cbValue2"
        Me.cbValue2.Size = New System.Drawing.Size(202, 21)
        Me.cbValue2.TabIndex = 91
        Me.cbValue2.Visible = False
        '
        'cbSeq
        '
        Me.cbSeq.AutoSize = True
        Me.cbSeq.Location = New System.Drawing.Point(7, 280)
        Me.cbSeq.Name = "cbSeq"
        Me.cbSeq.Size = New System.Drawing.Size(167, 17)
        Me.cbSeq.TabIndex = 93
        Me.cbSeq.Text = "Définir une séquence d'export"
        Me.cbSeq.UseVisualStyleBackColor = True
        '
        'rbInterval
        '
        Me.rbInterval.AutoSize = True
        Me.rbInterval.Checked = True
        Me.rbInterval.Location = New System.Drawing.Point(6, 30)
        Me.rbInterval.Name = "rbInterval"
        Me.rbInterval.Size = New System.Drawing.Size(194, 17)
        Me.rbInterval.TabIndex = 80
        Me.rbInterval.TabStop = True
        Me.rbInterval.Text = "Exécuter l'export à intervalle régulier"
        Me.rbInterval.UseVisualStyleBackColor = True
        '
        'mtbValue1
        '
        Me.mtbValue1.Location = New System.Drawing.Point(196, 47)
        Me.mtbValue1.Mask = "99"
        Me.mtbValue1.Name = "mtbValue1"
        Me.mtbValue1.Size = New System.Drawing.Size(31, 20)
        Me.mtbValue1.TabIndex = 1
        Me.mtbValue1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rbPlanif
        '
        Me.rbPlanif.AutoSize = True
        Me.rbPlanif.Location = New System.Drawing.Point(6, 117)
        Me.rbPlanif.Name = "rbPlanif"
        Me.rbPlanif.Size = New System.Drawing.Size(180, 17)
        Me.rbPlanif.TabIndex = 81
        Me.rbPlanif.Text = "Exécuter l'export par planification"
        Me.rbPlanif.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(51, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(136, 13)
        Me.Label4.TabIndex = 82
        Me.Label4.Text = "Exécuter l'export toutes les "
        '
        'cbUnitValue1
        '
        Me.cbUnitValue1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbUnitValue1.FormattingEnabled = True
        Me.cbUnitValue1.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cbUnitValue1.Location = New System.Drawing.Point(233, 48)
        Me.cbUnitValue1.Name = "cbUnitValue1"
        Me.cbUnitValue1.Size = New System.Drawing.Size(74, 21)
        Me.cbUnitValue1.TabIndex = 2
        '
        'mtbHour2
        '
        Me.mtbHour2.Enabled = False
        Me.mtbHour2.Location = New System.Drawing.Point(369, 167)
        Me.mtbHour2.Mask = "00:00"
        Me.mtbHour2.Name = "mtbHour2"
        Me.mtbHour2.Size = New System.Drawing.Size(62, 20)
        Me.mtbHour2.TabIndex = 5
        Me.mtbHour2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.mtbHour2.ValidatingType = GetType(Date)
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(50, 143)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(85, 13)
        Me.Label5.TabIndex = 84
        Me.Label5.Text = "Exécuter l'export"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(347, 170)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(16, 13)
        Me.Label6.TabIndex = 88
        Me.Label6.Text = "à "
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(120, 173)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(15, 13)
        Me.Label7.TabIndex = 86
        Me.Label7.Text = "le"
        '
        'cbEachMode
        '
        Me.cbEachMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbEachMode.Enabled = False
        Me.cbEachMode.FormattingEnabled = True
        Me.cbEachMode.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cbEachMode.Location = New System.Drawing.Point(148, 140)
        Me.cbEachMode.Name = "cbEachMode"
        Me.cbEachMode.Size = New System.Drawing.Size(141, 21)
        Me.cbEachMode.TabIndex = 3
        '
        'gbJours
        '
        Me.gbJours.Controls.Add(Me.cbDimanche)
        Me.gbJours.Controls.Add(Me.cbSamedi)
        Me.gbJours.Controls.Add(Me.cbVendredi)
        Me.gbJours.Controls.Add(Me.cbJeudi)
        Me.gbJours.Controls.Add(Me.cbMercredi)
        Me.gbJours.Controls.Add(Me.cbMardi)
        Me.gbJours.Controls.Add(Me.cbLundi)
        Me.gbJours.Location = New System.Drawing.Point(140, 167)
        Me.gbJours.Name = "gbJours"
        Me.gbJours.Size = New System.Drawing.Size(202, 95)
        Me.gbJours.TabIndex = 92
        Me.gbJours.TabStop = False
        Me.gbJours.Text = "Jours de la semaine"
        Me.gbJours.Visible = False
        '
        'cbDimanche
        '
        Me.cbDimanche.AutoSize = True
        Me.cbDimanche.Location = New System.Drawing.Point(6, 66)
        Me.cbDimanche.Name = "cbDimanche"
        Me.cbDimanche.Size = New System.Drawing.Size(74, 17)
        Me.cbDimanche.TabIndex = 6
        Me.cbDimanche.Text = "Dimanche"
        Me.cbDimanche.UseVisualStyleBackColor = True
        '
        'cbSamedi
        '
        Me.cbSamedi.AutoSize = True
        Me.cbSamedi.Location = New System.Drawing.Point(137, 42)
        Me.cbSamedi.Name = "cbSamedi"
        Me.cbSamedi.Size = New System.Drawing.Size(61, 17)
        Me.cbSamedi.TabIndex = 5
        Me.cbSamedi.Text = "Samedi"
        Me.cbSamedi.UseVisualStyleBackColor = True
        '
        'cbVendredi
        '
        Me.cbVendredi.AutoSize = True
        Me.cbVendredi.Location = New System.Drawing.Point(63, 43)
        Me.cbVendredi.Name = "cbVendredi"
        Me.cbVendredi.Size = New System.Drawing.Size(68, 17)
        Me.cbVendredi.TabIndex = 4
        Me.cbVendredi.Text = "Vendredi"
        Me.cbVendredi.UseVisualStyleBackColor = True
        '
        'cbJeudi
        '
        Me.cbJeudi.AutoSize = True
        Me.cbJeudi.Location = New System.Drawing.Point(6, 43)
        Me.cbJeudi.Name = "cbJeudi"
        Me.cbJeudi.Size = New System.Drawing.Size(51, 17)
        Me.cbJeudi.TabIndex = 3
        Me.cbJeudi.Text = "Jeudi"
        Me.cbJeudi.UseVisualStyleBackColor = True
        '
        'cbMercredi
        '
        Me.cbMercredi.AutoSize = True
        Me.cbMercredi.Location = New System.Drawing.Point(122, 19)
        Me.cbMercredi.Name = "cbMercredi"
        Me.cbMercredi.Size = New System.Drawing.Size(67, 17)
        Me.cbMercredi.TabIndex = 2
        Me.cbMercredi.Text = "Mercredi"
        Me.cbMercredi.UseVisualStyleBackColor = True
        '
        'cbMardi
        '
        Me.cbMardi.AutoSize = True
        Me.cbMardi.Location = New System.Drawing.Point(64, 20)
        Me.cbMardi.Name = "cbMardi"
        Me.cbMardi.Size = New System.Drawing.Size(52, 17)
        Me.cbMardi.TabIndex = 1
        Me.cbMardi.Text = "Mardi"
        Me.cbMardi.UseVisualStyleBackColor = True
        '
        'cbLundi
        '
        Me.cbLundi.AutoSize = True
        Me.cbLundi.Location = New System.Drawing.Point(6, 20)
        Me.cbLundi.Name = "cbLundi"
        Me.cbLundi.Size = New System.Drawing.Size(52, 17)
        Me.cbLundi.TabIndex = 0
        Me.cbLundi.Text = "Lundi"
        Me.cbLundi.UseVisualStyleBackColor = True
        '
        'tbTasksName
        '
        Me.tbTasksName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTasksName.Location = New System.Drawing.Point(108, 13)
        Me.tbTasksName.MaxLength = 100
        Me.tbTasksName.Name = "tbTasksName"
        Me.tbTasksName.Size = New System.Drawing.Size(656, 20)
        Me.tbTasksName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 13)
        Me.Label2.TabIndex = 99
        Me.Label2.Text = "Nom de la tâche :"
        '
        'gbExport
        '
        Me.gbExport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbExport.Controls.Add(Me.TabControl2)
        Me.gbExport.Controls.Add(Me.TableLayoutPanel10)
        Me.gbExport.Location = New System.Drawing.Point(90, 0)
        Me.gbExport.Name = "gbExport"
        Me.gbExport.Size = New System.Drawing.Size(770, 630)
        Me.gbExport.TabIndex = 109
        Me.gbExport.TabStop = False
        Me.gbExport.Text = "Export"
        Me.gbExport.Visible = False
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabPage4)
        Me.TabControl2.Controls.Add(Me.TabPage8)
        Me.TabControl2.Controls.Add(Me.TabPage5)
        Me.TabControl2.Controls.Add(Me.TabPage6)
        Me.TabControl2.Controls.Add(Me.TabPage7)
        Me.TabControl2.Controls.Add(Me.TabPage2)
        Me.TabControl2.Controls.Add(Me.TabPage1)
        Me.TabControl2.Controls.Add(Me.TabPage3)
        Me.TabControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl2.ImageList = Me.ImageList2
        Me.TabControl2.Location = New System.Drawing.Point(3, 70)
        Me.TabControl2.Multiline = True
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(764, 557)
        Me.TabControl2.TabIndex = 102
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.GroupBox6)
        Me.TabPage4.Controls.Add(Me.Label17)
        Me.TabPage4.Controls.Add(Me.cbIfRow)
        Me.TabPage4.ImageIndex = 0
        Me.TabPage4.Location = New System.Drawing.Point(4, 23)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(762, 530)
        Me.TabPage4.TabIndex = 0
        Me.TabPage4.Text = "Paramètres RPT"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.GroupBox4)
        Me.GroupBox6.Controls.Add(Me.cbParamSQL)
        Me.GroupBox6.Controls.Add(Me.dgvParams)
        Me.GroupBox6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox6.Location = New System.Drawing.Point(3, 30)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(756, 497)
        Me.GroupBox6.TabIndex = 9
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Paramètres du RPT"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.tbParamsSQL)
        Me.GroupBox4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox4.Location = New System.Drawing.Point(3, 208)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(750, 286)
        Me.GroupBox4.TabIndex = 12
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Paramètres via une requête SQL"
        '
        'tbParamsSQL
        '
        Me.tbParamsSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbParamsSQL.Enabled = False
        Me.tbParamsSQL.Location = New System.Drawing.Point(3, 16)
        Me.tbParamsSQL.Multiline = True
        Me.tbParamsSQL.Name = "tbParamsSQL"
        Me.tbParamsSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbParamsSQL.Size = New System.Drawing.Size(744, 267)
        Me.tbParamsSQL.TabIndex = 3
        '
        'cbParamSQL
        '
        Me.cbParamSQL.AutoSize = True
        Me.cbParamSQL.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbParamSQL.Location = New System.Drawing.Point(3, 181)
        Me.cbParamSQL.Name = "cbParamSQL"
        Me.cbParamSQL.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.cbParamSQL.Size = New System.Drawing.Size(750, 27)
        Me.cbParamSQL.TabIndex = 13
        Me.cbParamSQL.Text = "Renseigner les paramètres par une requête SQL"
        Me.cbParamSQL.UseVisualStyleBackColor = True
        '
        'dgvParams
        '
        Me.dgvParams.AllowUserToAddRows = False
        Me.dgvParams.AllowUserToDeleteRows = False
        Me.dgvParams.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvParams.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2})
        Me.dgvParams.Dock = System.Windows.Forms.DockStyle.Top
        Me.dgvParams.Location = New System.Drawing.Point(3, 16)
        Me.dgvParams.Name = "dgvParams"
        Me.dgvParams.Size = New System.Drawing.Size(750, 165)
        Me.dgvParams.TabIndex = 0
        '
        'Column1
        '
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Silver
        Me.Column1.DefaultCellStyle = DataGridViewCellStyle1
        Me.Column1.Frozen = True
        Me.Column1.HeaderText = "Paramètre"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column2
        '
        Me.Column2.HeaderText = "Valeur(s) du paramètre"
        Me.Column2.Name = "Column2"
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(7, 220)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(0, 13)
        Me.Label17.TabIndex = 11
        '
        'cbIfRow
        '
        Me.cbIfRow.AutoSize = True
        Me.cbIfRow.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbIfRow.Location = New System.Drawing.Point(3, 3)
        Me.cbIfRow.Name = "cbIfRow"
        Me.cbIfRow.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.cbIfRow.Size = New System.Drawing.Size(756, 27)
        Me.cbIfRow.TabIndex = 10
        Me.cbIfRow.Text = "Ne pas exporter le fichier s'il n'y a pas d'enregistrement"
        Me.cbIfRow.UseVisualStyleBackColor = True
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.dgvUsersSAP)
        Me.TabPage8.ImageIndex = 1
        Me.TabPage8.Location = New System.Drawing.Point(4, 23)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Size = New System.Drawing.Size(775, 530)
        Me.TabPage8.TabIndex = 4
        Me.TabPage8.Text = "Utilisateurs SAP"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'dgvUsersSAP
        '
        Me.dgvUsersSAP.AllowUserToAddRows = False
        Me.dgvUsersSAP.AllowUserToDeleteRows = False
        Me.dgvUsersSAP.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvUsersSAP.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column3, Me.Column4, Me.Column5, Me.Column6, Me.email_cc, Me.email_cci})
        Me.dgvUsersSAP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvUsersSAP.Location = New System.Drawing.Point(0, 0)
        Me.dgvUsersSAP.Name = "dgvUsersSAP"
        Me.dgvUsersSAP.Size = New System.Drawing.Size(775, 530)
        Me.dgvUsersSAP.TabIndex = 0
        '
        'Column3
        '
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Silver
        Me.Column3.DefaultCellStyle = DataGridViewCellStyle2
        Me.Column3.Frozen = True
        Me.Column3.HeaderText = "Utilisateur"
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column4
        '
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Silver
        Me.Column4.DefaultCellStyle = DataGridViewCellStyle3
        Me.Column4.Frozen = True
        Me.Column4.HeaderText = "E-mail"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        Me.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column5
        '
        Me.Column5.HeaderText = "Interne"
        Me.Column5.Name = "Column5"
        '
        'Column6
        '
        Me.Column6.HeaderText = "To"
        Me.Column6.Name = "Column6"
        '
        'email_cc
        '
        Me.email_cc.HeaderText = "CC"
        Me.email_cc.Name = "email_cc"
        Me.email_cc.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.email_cc.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'email_cci
        '
        Me.email_cci.HeaderText = "CCi"
        Me.email_cci.Name = "email_cci"
        Me.email_cci.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.email_cci.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.TableLayoutPanel3)
        Me.TabPage5.Controls.Add(Me.GroupBox2)
        Me.TabPage5.ImageIndex = 2
        Me.TabPage5.Location = New System.Drawing.Point(4, 23)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(775, 530)
        Me.TabPage5.TabIndex = 1
        Me.TabPage5.Text = "Emails"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.ColumnCount = 4
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.Label18, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.tbMailBody, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.cbBodyEncodingHTML, 3, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label9, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.cbForceBodyHTML, 2, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.tbMailExp, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.tbMailSubject, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.Label10, 0, 2)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 258)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 4
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(769, 269)
        Me.TableLayoutPanel3.TabIndex = 17
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label18.Location = New System.Drawing.Point(3, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(103, 26)
        Me.Label18.TabIndex = 14
        Me.Label18.Text = "Email expéditeur :"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbMailBody
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.tbMailBody, 4)
        Me.tbMailBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbMailBody.Location = New System.Drawing.Point(3, 78)
        Me.tbMailBody.Multiline = True
        Me.tbMailBody.Name = "tbMailBody"
        Me.tbMailBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbMailBody.Size = New System.Drawing.Size(763, 718)
        Me.tbMailBody.TabIndex = 6
        '
        'cbBodyEncodingHTML
        '
        Me.cbBodyEncodingHTML.AutoSize = True
        Me.cbBodyEncodingHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbBodyEncodingHTML.Location = New System.Drawing.Point(615, 55)
        Me.cbBodyEncodingHTML.Name = "cbBodyEncodingHTML"
        Me.cbBodyEncodingHTML.Size = New System.Drawing.Size(151, 17)
        Me.cbBodyEncodingHTML.TabIndex = 16
        Me.cbBodyEncodingHTML.Text = "Encoder le texte en HTML"
        Me.cbBodyEncodingHTML.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label9.Location = New System.Drawing.Point(3, 26)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(103, 26)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "Sujet : "
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbForceBodyHTML
        '
        Me.cbForceBodyHTML.AutoSize = True
        Me.cbForceBodyHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbForceBodyHTML.Location = New System.Drawing.Point(523, 55)
        Me.cbForceBodyHTML.Name = "cbForceBodyHTML"
        Me.cbForceBodyHTML.Size = New System.Drawing.Size(86, 17)
        Me.cbForceBodyHTML.TabIndex = 15
        Me.cbForceBodyHTML.Text = "Mode HTML"
        Me.cbForceBodyHTML.UseVisualStyleBackColor = True
        '
        'tbMailExp
        '
        Me.tbMailExp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel3.SetColumnSpan(Me.tbMailExp, 3)
        Me.tbMailExp.Location = New System.Drawing.Point(112, 3)
        Me.tbMailExp.Name = "tbMailExp"
        Me.tbMailExp.Size = New System.Drawing.Size(654, 20)
        Me.tbMailExp.TabIndex = 4
        '
        'tbMailSubject
        '
        Me.tbMailSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel3.SetColumnSpan(Me.tbMailSubject, 3)
        Me.tbMailSubject.Location = New System.Drawing.Point(112, 29)
        Me.tbMailSubject.Name = "tbMailSubject"
        Me.tbMailSubject.Size = New System.Drawing.Size(654, 20)
        Me.tbMailSubject.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label10.Location = New System.Drawing.Point(3, 52)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(103, 23)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "Corps du message : "
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.SplitContainer2)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox2.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(769, 255)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Emails externes"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 16)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.TableLayoutPanel4)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.TableLayoutPanel5)
        Me.SplitContainer2.Size = New System.Drawing.Size(763, 236)
        Me.SplitContainer2.SplitterDistance = 393
        Me.SplitContainer2.TabIndex = 16
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.ColumnCount = 4
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.Label8, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.dgvemail, 0, 2)
        Me.TableLayoutPanel4.Controls.Add(Me.tbEmail, 1, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.bAddEmail, 2, 1)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(391, 234)
        Me.TableLayoutPanel4.TabIndex = 0
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label8.Location = New System.Drawing.Point(3, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(32, 26)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "Email"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dgvemail
        '
        Me.dgvemail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvemail.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.emaillabel, Me.destinataireEmail, Me.destinatairecopie, Me.destinatairecache})
        Me.TableLayoutPanel4.SetColumnSpan(Me.dgvemail, 4)
        Me.dgvemail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvemail.Location = New System.Drawing.Point(3, 58)
        Me.dgvemail.Name = "dgvemail"
        Me.dgvemail.Size = New System.Drawing.Size(385, 173)
        Me.dgvemail.TabIndex = 15
        '
        'emaillabel
        '
        Me.emaillabel.HeaderText = "E-mail"
        Me.emaillabel.Name = "emaillabel"
        Me.emaillabel.Width = 120
        '
        'destinataireEmail
        '
        Me.destinataireEmail.HeaderText = "To"
        Me.destinataireEmail.Name = "destinataireEmail"
        Me.destinataireEmail.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.destinataireEmail.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.destinataireEmail.Width = 50
        '
        'destinatairecopie
        '
        Me.destinatairecopie.HeaderText = "CC"
        Me.destinatairecopie.Name = "destinatairecopie"
        Me.destinatairecopie.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.destinatairecopie.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.destinatairecopie.Width = 50
        '
        'destinatairecache
        '
        Me.destinatairecache.HeaderText = "CCI"
        Me.destinatairecache.Name = "destinatairecache"
        Me.destinatairecache.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.destinatairecache.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.destinatairecache.Width = 50
        '
        'tbEmail
        '
        Me.TableLayoutPanel4.SetColumnSpan(Me.tbEmail, 3)
        Me.tbEmail.Dock = System.Windows.Forms.DockStyle.Top
        Me.tbEmail.Location = New System.Drawing.Point(41, 3)
        Me.tbEmail.Name = "tbEmail"
        Me.tbEmail.Size = New System.Drawing.Size(347, 20)
        Me.tbEmail.TabIndex = 2
        '
        'bAddEmail
        '
        Me.bAddEmail.AutoSize = True
        Me.bAddEmail.Dock = System.Windows.Forms.DockStyle.Top
        Me.bAddEmail.Location = New System.Drawing.Point(187, 29)
        Me.bAddEmail.Name = "bAddEmail"
        Me.bAddEmail.Size = New System.Drawing.Size(55, 23)
        Me.bAddEmail.TabIndex = 1
        Me.bAddEmail.Text = "Ajouter"
        Me.bAddEmail.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel5
        '
        Me.TableLayoutPanel5.ColumnCount = 1
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel5.Controls.Add(Me.GroupBox5, 0, 1)
        Me.TableLayoutPanel5.Controls.Add(Me.cbEmailSQL, 0, 0)
        Me.TableLayoutPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel5.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        Me.TableLayoutPanel5.RowCount = 2
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel5.Size = New System.Drawing.Size(364, 234)
        Me.TableLayoutPanel5.TabIndex = 0
        '
        'GroupBox5
        '
        Me.GroupBox5.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox5.Controls.Add(Me.tbEmailsSQL)
        Me.GroupBox5.Location = New System.Drawing.Point(3, 26)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(358, 205)
        Me.GroupBox5.TabIndex = 13
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Paramètres via une requête SQL"
        '
        'tbEmailsSQL
        '
        Me.tbEmailsSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbEmailsSQL.Enabled = False
        Me.tbEmailsSQL.Location = New System.Drawing.Point(3, 16)
        Me.tbEmailsSQL.Multiline = True
        Me.tbEmailsSQL.Name = "tbEmailsSQL"
        Me.tbEmailsSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbEmailsSQL.Size = New System.Drawing.Size(352, 186)
        Me.tbEmailsSQL.TabIndex = 3
        '
        'cbEmailSQL
        '
        Me.cbEmailSQL.AutoSize = True
        Me.cbEmailSQL.Location = New System.Drawing.Point(3, 3)
        Me.cbEmailSQL.Name = "cbEmailSQL"
        Me.cbEmailSQL.Size = New System.Drawing.Size(206, 17)
        Me.cbEmailSQL.TabIndex = 14
        Me.cbEmailSQL.Text = "Définir les emails par une requête SQL"
        Me.cbEmailSQL.UseVisualStyleBackColor = True
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.TableLayoutPanel6)
        Me.TabPage6.ImageIndex = 3
        Me.TabPage6.Location = New System.Drawing.Point(4, 23)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(756, 530)
        Me.TabPage6.TabIndex = 2
        Me.TabPage6.Text = "Exports"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel6
        '
        Me.TableLayoutPanel6.ColumnCount = 3
        Me.TableLayoutPanel6.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel6.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel6.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel6.Controls.Add(Me.rbPDF, 0, 0)
        Me.TableLayoutPanel6.Controls.Add(Me.gbSupHTML, 0, 10)
        Me.TableLayoutPanel6.Controls.Add(Me.rbWord, 0, 1)
        Me.TableLayoutPanel6.Controls.Add(Me.tbFicName, 1, 9)
        Me.TableLayoutPanel6.Controls.Add(Me.rbExcel, 0, 2)
        Me.TableLayoutPanel6.Controls.Add(Me.Label13, 0, 9)
        Me.TableLayoutPanel6.Controls.Add(Me.rbRTF, 0, 4)
        Me.TableLayoutPanel6.Controls.Add(Me.bParFic, 2, 8)
        Me.TableLayoutPanel6.Controls.Add(Me.rbHTML, 0, 5)
        Me.TableLayoutPanel6.Controls.Add(Me.rbCSV, 0, 6)
        Me.TableLayoutPanel6.Controls.Add(Me.tbFicPath, 1, 8)
        Me.TableLayoutPanel6.Controls.Add(Me.Label15, 0, 8)
        Me.TableLayoutPanel6.Controls.Add(Me.rbExcelWorkbook, 0, 3)
        Me.TableLayoutPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel6.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel6.Name = "TableLayoutPanel6"
        Me.TableLayoutPanel6.RowCount = 11
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel6.Size = New System.Drawing.Size(756, 530)
        Me.TableLayoutPanel6.TabIndex = 22
        '
        'rbPDF
        '
        Me.rbPDF.AutoSize = True
        Me.rbPDF.Checked = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbPDF, 3)
        Me.rbPDF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbPDF.Location = New System.Drawing.Point(3, 3)
        Me.rbPDF.Name = "rbPDF"
        Me.rbPDF.Size = New System.Drawing.Size(750, 17)
        Me.rbPDF.TabIndex = 0
        Me.rbPDF.TabStop = True
        Me.rbPDF.Text = "PDF"
        Me.rbPDF.UseVisualStyleBackColor = True
        '
        'gbSupHTML
        '
        Me.gbSupHTML.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.gbSupHTML, 3)
        Me.gbSupHTML.Controls.Add(Me.TableLayoutPanel7)
        Me.gbSupHTML.Dock = System.Windows.Forms.DockStyle.Top
        Me.gbSupHTML.Location = New System.Drawing.Point(3, 236)
        Me.gbSupHTML.Name = "gbSupHTML"
        Me.gbSupHTML.Size = New System.Drawing.Size(750, 71)
        Me.gbSupHTML.TabIndex = 21
        Me.gbSupHTML.TabStop = False
        Me.gbSupHTML.Text = "Suppléments HTML"
        Me.gbSupHTML.Visible = False
        '
        'TableLayoutPanel7
        '
        Me.TableLayoutPanel7.AutoSize = True
        Me.TableLayoutPanel7.ColumnCount = 4
        Me.TableLayoutPanel7.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel7.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel7.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel7.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel7.Controls.Add(Me.lRefresh1, 0, 0)
        Me.TableLayoutPanel7.Controls.Add(Me.tbHTML_URL, 1, 1)
        Me.TableLayoutPanel7.Controls.Add(Me.mtbRefreshHTML, 1, 0)
        Me.TableLayoutPanel7.Controls.Add(Me.Label11, 0, 1)
        Me.TableLayoutPanel7.Controls.Add(Me.lRefresh2, 2, 0)
        Me.TableLayoutPanel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel7.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel7.Name = "TableLayoutPanel7"
        Me.TableLayoutPanel7.RowCount = 2
        Me.TableLayoutPanel7.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel7.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel7.Size = New System.Drawing.Size(744, 52)
        Me.TableLayoutPanel7.TabIndex = 23
        '
        'lRefresh1
        '
        Me.lRefresh1.AutoSize = True
        Me.lRefresh1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lRefresh1.Location = New System.Drawing.Point(3, 0)
        Me.lRefresh1.Name = "lRefresh1"
        Me.lRefresh1.Size = New System.Drawing.Size(167, 26)
        Me.lRefresh1.TabIndex = 17
        Me.lRefresh1.Text = "Rafraichissement HTML toute les "
        Me.lRefresh1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbHTML_URL
        '
        Me.tbHTML_URL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel7.SetColumnSpan(Me.tbHTML_URL, 3)
        Me.tbHTML_URL.Location = New System.Drawing.Point(176, 29)
        Me.tbHTML_URL.Name = "tbHTML_URL"
        Me.tbHTML_URL.Size = New System.Drawing.Size(565, 20)
        Me.tbHTML_URL.TabIndex = 22
        '
        'mtbRefreshHTML
        '
        Me.mtbRefreshHTML.Location = New System.Drawing.Point(176, 3)
        Me.mtbRefreshHTML.Mask = "99999"
        Me.mtbRefreshHTML.Name = "mtbRefreshHTML"
        Me.mtbRefreshHTML.Size = New System.Drawing.Size(42, 20)
        Me.mtbRefreshHTML.TabIndex = 19
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label11.Location = New System.Drawing.Point(3, 26)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(167, 26)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "URL suivante (option) : "
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lRefresh2
        '
        Me.lRefresh2.AutoSize = True
        Me.lRefresh2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lRefresh2.Location = New System.Drawing.Point(224, 0)
        Me.lRefresh2.Name = "lRefresh2"
        Me.lRefresh2.Size = New System.Drawing.Size(53, 26)
        Me.lRefresh2.TabIndex = 20
        Me.lRefresh2.Text = "secondes"
        Me.lRefresh2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rbWord
        '
        Me.rbWord.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbWord, 3)
        Me.rbWord.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbWord.Location = New System.Drawing.Point(3, 26)
        Me.rbWord.Name = "rbWord"
        Me.rbWord.Size = New System.Drawing.Size(750, 17)
        Me.rbWord.TabIndex = 1
        Me.rbWord.Text = "Microsoft Word"
        Me.rbWord.UseVisualStyleBackColor = True
        '
        'tbFicName
        '
        Me.tbFicName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel6.SetColumnSpan(Me.tbFicName, 2)
        Me.tbFicName.Location = New System.Drawing.Point(185, 210)
        Me.tbFicName.Name = "tbFicName"
        Me.tbFicName.Size = New System.Drawing.Size(568, 20)
        Me.tbFicName.TabIndex = 3
        '
        'rbExcel
        '
        Me.rbExcel.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbExcel, 3)
        Me.rbExcel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbExcel.Location = New System.Drawing.Point(3, 49)
        Me.rbExcel.Name = "rbExcel"
        Me.rbExcel.Size = New System.Drawing.Size(750, 17)
        Me.rbExcel.TabIndex = 2
        Me.rbExcel.Text = "Microsoft Excel"
        Me.rbExcel.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label13.Location = New System.Drawing.Point(3, 207)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(176, 26)
        Me.Label13.TabIndex = 16
        Me.Label13.Text = "Nom du fichier généré :"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rbRTF
        '
        Me.rbRTF.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbRTF, 3)
        Me.rbRTF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbRTF.Location = New System.Drawing.Point(3, 95)
        Me.rbRTF.Name = "rbRTF"
        Me.rbRTF.Size = New System.Drawing.Size(750, 17)
        Me.rbRTF.TabIndex = 3
        Me.rbRTF.Text = "RTF"
        Me.rbRTF.UseVisualStyleBackColor = True
        '
        'bParFic
        '
        Me.bParFic.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bParFic.Location = New System.Drawing.Point(726, 184)
        Me.bParFic.Name = "bParFic"
        Me.bParFic.Size = New System.Drawing.Size(27, 20)
        Me.bParFic.TabIndex = 2
        Me.bParFic.Text = "..."
        Me.bParFic.UseVisualStyleBackColor = True
        '
        'rbHTML
        '
        Me.rbHTML.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbHTML, 3)
        Me.rbHTML.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbHTML.Location = New System.Drawing.Point(3, 118)
        Me.rbHTML.Name = "rbHTML"
        Me.rbHTML.Size = New System.Drawing.Size(750, 17)
        Me.rbHTML.TabIndex = 4
        Me.rbHTML.Text = "HTML"
        Me.rbHTML.UseVisualStyleBackColor = True
        '
        'rbCSV
        '
        Me.rbCSV.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbCSV, 3)
        Me.rbCSV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbCSV.Location = New System.Drawing.Point(3, 141)
        Me.rbCSV.Name = "rbCSV"
        Me.rbCSV.Size = New System.Drawing.Size(750, 17)
        Me.rbCSV.TabIndex = 5
        Me.rbCSV.Text = "CSV"
        Me.rbCSV.UseVisualStyleBackColor = True
        '
        'tbFicPath
        '
        Me.tbFicPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFicPath.Location = New System.Drawing.Point(185, 184)
        Me.tbFicPath.Name = "tbFicPath"
        Me.tbFicPath.Size = New System.Drawing.Size(535, 20)
        Me.tbFicPath.TabIndex = 1
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label15.Location = New System.Drawing.Point(3, 181)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(176, 26)
        Me.Label15.TabIndex = 13
        Me.Label15.Text = "Emplacement des fichiers exportés :"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rbExcelWorkbook
        '
        Me.rbExcelWorkbook.AutoSize = True
        Me.TableLayoutPanel6.SetColumnSpan(Me.rbExcelWorkbook, 3)
        Me.rbExcelWorkbook.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rbExcelWorkbook.Location = New System.Drawing.Point(3, 72)
        Me.rbExcelWorkbook.Name = "rbExcelWorkbook"
        Me.rbExcelWorkbook.Size = New System.Drawing.Size(750, 17)
        Me.rbExcelWorkbook.TabIndex = 22
        Me.rbExcelWorkbook.TabStop = True
        Me.rbExcelWorkbook.Text = "Microsoft Excel Workbook"
        Me.rbExcelWorkbook.UseVisualStyleBackColor = True
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.TableLayoutPanel8)
        Me.TabPage7.ImageIndex = 4
        Me.TabPage7.Location = New System.Drawing.Point(4, 23)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Size = New System.Drawing.Size(775, 530)
        Me.TabPage7.TabIndex = 3
        Me.TabPage7.Text = "Impressions"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel8
        '
        Me.TableLayoutPanel8.AutoSize = True
        Me.TableLayoutPanel8.ColumnCount = 6
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel8.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel8.Controls.Add(Me.cbPrint, 0, 0)
        Me.TableLayoutPanel8.Controls.Add(Me.Label31, 4, 2)
        Me.TableLayoutPanel8.Controls.Add(Me.Label14, 1, 1)
        Me.TableLayoutPanel8.Controls.Add(Me.cbPrinter, 3, 1)
        Me.TableLayoutPanel8.Controls.Add(Me.mtbNbPrint, 3, 2)
        Me.TableLayoutPanel8.Controls.Add(Me.Label30, 2, 2)
        Me.TableLayoutPanel8.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel8.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel8.Name = "TableLayoutPanel8"
        Me.TableLayoutPanel8.RowCount = 3
        Me.TableLayoutPanel8.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel8.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel8.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel8.Size = New System.Drawing.Size(775, 76)
        Me.TableLayoutPanel8.TabIndex = 2019
        '
        'cbPrint
        '
        Me.cbPrint.AutoSize = True
        Me.TableLayoutPanel8.SetColumnSpan(Me.cbPrint, 4)
        Me.cbPrint.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbPrint.Location = New System.Drawing.Point(3, 3)
        Me.cbPrint.Name = "cbPrint"
        Me.cbPrint.Size = New System.Drawing.Size(230, 17)
        Me.cbPrint.TabIndex = 2018
        Me.cbPrint.Text = "Imprimer l'export"
        Me.cbPrint.UseVisualStyleBackColor = True
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label31.Location = New System.Drawing.Point(239, 50)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(62, 26)
        Me.Label31.TabIndex = 2016
        Me.Label31.Text = "exemplaires"
        Me.Label31.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.TableLayoutPanel8.SetColumnSpan(Me.Label14, 2)
        Me.Label14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label14.Location = New System.Drawing.Point(23, 23)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(187, 27)
        Me.Label14.TabIndex = 2017
        Me.Label14.Text = "Imprimer le document sur l'imprimante :"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbPrinter
        '
        Me.TableLayoutPanel8.SetColumnSpan(Me.cbPrinter, 3)
        Me.cbPrinter.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbPrinter.Enabled = False
        Me.cbPrinter.FormattingEnabled = True
        Me.cbPrinter.Location = New System.Drawing.Point(216, 26)
        Me.cbPrinter.Name = "cbPrinter"
        Me.cbPrinter.Size = New System.Drawing.Size(556, 21)
        Me.cbPrinter.TabIndex = 4
        '
        'mtbNbPrint
        '
        Me.mtbNbPrint.Dock = System.Windows.Forms.DockStyle.Top
        Me.mtbNbPrint.Enabled = False
        Me.mtbNbPrint.Location = New System.Drawing.Point(216, 53)
        Me.mtbNbPrint.Mask = "9"
        Me.mtbNbPrint.Name = "mtbNbPrint"
        Me.mtbNbPrint.Size = New System.Drawing.Size(17, 20)
        Me.mtbNbPrint.TabIndex = 5
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label30.Location = New System.Drawing.Point(191, 50)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(19, 26)
        Me.Label30.TabIndex = 2014
        Me.Label30.Text = "en"
        Me.Label30.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.gbAttachmentsSQL)
        Me.TabPage2.Controls.Add(Me.cbAttachmentsSQL)
        Me.TabPage2.Controls.Add(Me.gbAttachmentsManual)
        Me.TabPage2.ImageIndex = 6
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(756, 530)
        Me.TabPage2.TabIndex = 6
        Me.TabPage2.Text = "Pièces jointes"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'gbAttachmentsSQL
        '
        Me.gbAttachmentsSQL.Controls.Add(Me.tbAttachmentsSQL)
        Me.gbAttachmentsSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbAttachmentsSQL.Enabled = False
        Me.gbAttachmentsSQL.Location = New System.Drawing.Point(3, 259)
        Me.gbAttachmentsSQL.Name = "gbAttachmentsSQL"
        Me.gbAttachmentsSQL.Size = New System.Drawing.Size(750, 268)
        Me.gbAttachmentsSQL.TabIndex = 124
        Me.gbAttachmentsSQL.TabStop = False
        Me.gbAttachmentsSQL.Text = "Pièces jointes via une requête SQL"
        '
        'tbAttachmentsSQL
        '
        Me.tbAttachmentsSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbAttachmentsSQL.Location = New System.Drawing.Point(3, 16)
        Me.tbAttachmentsSQL.Multiline = True
        Me.tbAttachmentsSQL.Name = "tbAttachmentsSQL"
        Me.tbAttachmentsSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbAttachmentsSQL.Size = New System.Drawing.Size(744, 249)
        Me.tbAttachmentsSQL.TabIndex = 3
        '
        'cbAttachmentsSQL
        '
        Me.cbAttachmentsSQL.AutoSize = True
        Me.cbAttachmentsSQL.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbAttachmentsSQL.Location = New System.Drawing.Point(3, 232)
        Me.cbAttachmentsSQL.Name = "cbAttachmentsSQL"
        Me.cbAttachmentsSQL.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.cbAttachmentsSQL.Size = New System.Drawing.Size(750, 27)
        Me.cbAttachmentsSQL.TabIndex = 123
        Me.cbAttachmentsSQL.Text = "Renseigner les pièces jointes par une requête SQL. Le résultat doit contenir seule" & _
            "ment les chemins absolus des fichiers"
        Me.cbAttachmentsSQL.UseVisualStyleBackColor = True
        '
        'gbAttachmentsManual
        '
        Me.gbAttachmentsManual.Controls.Add(Me.lvExpAttachment)
        Me.gbAttachmentsManual.Controls.Add(Me.TableLayoutPanel9)
        Me.gbAttachmentsManual.Dock = System.Windows.Forms.DockStyle.Top
        Me.gbAttachmentsManual.Location = New System.Drawing.Point(3, 3)
        Me.gbAttachmentsManual.Name = "gbAttachmentsManual"
        Me.gbAttachmentsManual.Size = New System.Drawing.Size(750, 229)
        Me.gbAttachmentsManual.TabIndex = 122
        Me.gbAttachmentsManual.TabStop = False
        Me.gbAttachmentsManual.Text = "Pièces jointes manuelles"
        '
        'lvExpAttachment
        '
        Me.lvExpAttachment.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.File, Me.Path, Me.AttachmentDate})
        Me.lvExpAttachment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvExpAttachment.FullRowSelect = True
        Me.lvExpAttachment.HideSelection = False
        Me.lvExpAttachment.Location = New System.Drawing.Point(3, 16)
        Me.lvExpAttachment.MultiSelect = False
        Me.lvExpAttachment.Name = "lvExpAttachment"
        Me.lvExpAttachment.Size = New System.Drawing.Size(744, 181)
        Me.lvExpAttachment.TabIndex = 121
        Me.lvExpAttachment.UseCompatibleStateImageBehavior = False
        Me.lvExpAttachment.View = System.Windows.Forms.View.Details
        '
        'File
        '
        Me.File.Text = "Fichier"
        Me.File.Width = 107
        '
        'Path
        '
        Me.Path.Text = "Chemin"
        Me.Path.Width = 250
        '
        'AttachmentDate
        '
        Me.AttachmentDate.Text = "Date de la pièce jointe"
        Me.AttachmentDate.Width = 124
        '
        'TableLayoutPanel9
        '
        Me.TableLayoutPanel9.AutoSize = True
        Me.TableLayoutPanel9.ColumnCount = 4
        Me.TableLayoutPanel9.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel9.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel9.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel9.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel9.Controls.Add(Me.bAttachmentsConsult, 3, 0)
        Me.TableLayoutPanel9.Controls.Add(Me.bAttachmentDel, 1, 0)
        Me.TableLayoutPanel9.Controls.Add(Me.bAttachmentAdd, 0, 0)
        Me.TableLayoutPanel9.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TableLayoutPanel9.Location = New System.Drawing.Point(3, 197)
        Me.TableLayoutPanel9.Name = "TableLayoutPanel9"
        Me.TableLayoutPanel9.RowCount = 1
        Me.TableLayoutPanel9.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel9.Size = New System.Drawing.Size(744, 29)
        Me.TableLayoutPanel9.TabIndex = 122
        '
        'bAttachmentsConsult
        '
        Me.bAttachmentsConsult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAttachmentsConsult.Location = New System.Drawing.Point(639, 3)
        Me.bAttachmentsConsult.Name = "bAttachmentsConsult"
        Me.bAttachmentsConsult.Size = New System.Drawing.Size(102, 23)
        Me.bAttachmentsConsult.TabIndex = 119
        Me.bAttachmentsConsult.Text = "Consulter"
        Me.bAttachmentsConsult.UseVisualStyleBackColor = True
        '
        'bAttachmentDel
        '
        Me.bAttachmentDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bAttachmentDel.Location = New System.Drawing.Point(111, 3)
        Me.bAttachmentDel.Name = "bAttachmentDel"
        Me.bAttachmentDel.Size = New System.Drawing.Size(102, 23)
        Me.bAttachmentDel.TabIndex = 120
        Me.bAttachmentDel.Text = "Supprimer"
        Me.bAttachmentDel.UseVisualStyleBackColor = True
        '
        'bAttachmentAdd
        '
        Me.bAttachmentAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bAttachmentAdd.Location = New System.Drawing.Point(3, 3)
        Me.bAttachmentAdd.Name = "bAttachmentAdd"
        Me.bAttachmentAdd.Size = New System.Drawing.Size(102, 23)
        Me.bAttachmentAdd.TabIndex = 118
        Me.bAttachmentAdd.Text = "Ajouter"
        Me.bAttachmentAdd.UseVisualStyleBackColor = True
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.SplitContainer1)
        Me.TabPage1.ImageIndex = 5
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(775, 530)
        Me.TabPage1.TabIndex = 5
        Me.TabPage1.Text = "Post-Exports"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GroupBox3)
        Me.SplitContainer1.Size = New System.Drawing.Size(769, 524)
        Me.SplitContainer1.SplitterDistance = 193
        Me.SplitContainer1.TabIndex = 4
        '
        'GroupBox1
        '
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.Controls.Add(Me.TableLayoutPanel1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(767, 191)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Succès"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.cbScriptOnSuccess, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tbScriptOnSuccess, 1, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(761, 172)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'cbScriptOnSuccess
        '
        Me.cbScriptOnSuccess.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.cbScriptOnSuccess, 2)
        Me.cbScriptOnSuccess.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbScriptOnSuccess.Location = New System.Drawing.Point(3, 3)
        Me.cbScriptOnSuccess.Name = "cbScriptOnSuccess"
        Me.cbScriptOnSuccess.Size = New System.Drawing.Size(755, 17)
        Me.cbScriptOnSuccess.TabIndex = 0
        Me.cbScriptOnSuccess.Text = "Exécution d'une requête SQL après l'export en succès"
        Me.cbScriptOnSuccess.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.cbScriptOnSuccess.UseVisualStyleBackColor = True
        '
        'tbScriptOnSuccess
        '
        Me.tbScriptOnSuccess.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbScriptOnSuccess.Enabled = False
        Me.tbScriptOnSuccess.Location = New System.Drawing.Point(23, 26)
        Me.tbScriptOnSuccess.Multiline = True
        Me.tbScriptOnSuccess.Name = "tbScriptOnSuccess"
        Me.tbScriptOnSuccess.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbScriptOnSuccess.Size = New System.Drawing.Size(735, 143)
        Me.tbScriptOnSuccess.TabIndex = 1
        '
        'GroupBox3
        '
        Me.GroupBox3.AutoSize = True
        Me.GroupBox3.Controls.Add(Me.TableLayoutPanel2)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(767, 325)
        Me.GroupBox3.TabIndex = 5
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Erreurs"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 7
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.cbScriptOnError, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.tbScriptOnError, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_cbRecovery, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_lNbMax, 1, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_nudNbMax, 2, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_lMailAlert, 4, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_tMailAlert, 5, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.PostExport_bInitErrLoop, 1, 4)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 5
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(761, 306)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'cbScriptOnError
        '
        Me.cbScriptOnError.AutoSize = True
        Me.TableLayoutPanel2.SetColumnSpan(Me.cbScriptOnError, 7)
        Me.cbScriptOnError.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbScriptOnError.Location = New System.Drawing.Point(3, 3)
        Me.cbScriptOnError.Name = "cbScriptOnError"
        Me.cbScriptOnError.Size = New System.Drawing.Size(755, 17)
        Me.cbScriptOnError.TabIndex = 2
        Me.cbScriptOnError.Text = "Exécution d'une requête SQL après l'export en erreur"
        Me.cbScriptOnError.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.cbScriptOnError.UseVisualStyleBackColor = True
        '
        'tbScriptOnError
        '
        Me.TableLayoutPanel2.SetColumnSpan(Me.tbScriptOnError, 6)
        Me.tbScriptOnError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbScriptOnError.Enabled = False
        Me.tbScriptOnError.Location = New System.Drawing.Point(23, 26)
        Me.tbScriptOnError.Multiline = True
        Me.tbScriptOnError.Name = "tbScriptOnError"
        Me.tbScriptOnError.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbScriptOnError.Size = New System.Drawing.Size(735, 211)
        Me.tbScriptOnError.TabIndex = 3
        '
        'PostExport_cbRecovery
        '
        Me.PostExport_cbRecovery.AutoSize = True
        Me.TableLayoutPanel2.SetColumnSpan(Me.PostExport_cbRecovery, 4)
        Me.PostExport_cbRecovery.Dock = System.Windows.Forms.DockStyle.Top
        Me.PostExport_cbRecovery.Location = New System.Drawing.Point(3, 243)
        Me.PostExport_cbRecovery.Name = "PostExport_cbRecovery"
        Me.PostExport_cbRecovery.Size = New System.Drawing.Size(254, 17)
        Me.PostExport_cbRecovery.TabIndex = 4
        Me.PostExport_cbRecovery.Text = "Réessayer l'export en cas d'erreur"
        Me.PostExport_cbRecovery.UseVisualStyleBackColor = True
        '
        'PostExport_lNbMax
        '
        Me.PostExport_lNbMax.AutoSize = True
        Me.PostExport_lNbMax.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PostExport_lNbMax.Enabled = False
        Me.PostExport_lNbMax.Location = New System.Drawing.Point(23, 263)
        Me.PostExport_lNbMax.Name = "PostExport_lNbMax"
        Me.PostExport_lNbMax.Size = New System.Drawing.Size(144, 20)
        Me.PostExport_lNbMax.TabIndex = 5
        Me.PostExport_lNbMax.Text = "Nombre max. des tentatives :"
        Me.PostExport_lNbMax.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PostExport_nudNbMax
        '
        Me.PostExport_nudNbMax.Dock = System.Windows.Forms.DockStyle.Top
        Me.PostExport_nudNbMax.Enabled = False
        Me.PostExport_nudNbMax.Location = New System.Drawing.Point(170, 263)
        Me.PostExport_nudNbMax.Margin = New System.Windows.Forms.Padding(0)
        Me.PostExport_nudNbMax.Name = "PostExport_nudNbMax"
        Me.PostExport_nudNbMax.Size = New System.Drawing.Size(60, 20)
        Me.PostExport_nudNbMax.TabIndex = 6
        Me.PostExport_nudNbMax.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'PostExport_lMailAlert
        '
        Me.PostExport_lMailAlert.AutoSize = True
        Me.PostExport_lMailAlert.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PostExport_lMailAlert.Enabled = False
        Me.PostExport_lMailAlert.Location = New System.Drawing.Point(263, 263)
        Me.PostExport_lMailAlert.Name = "PostExport_lMailAlert"
        Me.PostExport_lMailAlert.Size = New System.Drawing.Size(137, 20)
        Me.PostExport_lMailAlert.TabIndex = 7
        Me.PostExport_lMailAlert.Text = "Mail destinataire de l'alerte :"
        Me.PostExport_lMailAlert.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PostExport_tMailAlert
        '
        Me.PostExport_tMailAlert.Dock = System.Windows.Forms.DockStyle.Top
        Me.PostExport_tMailAlert.Enabled = False
        Me.PostExport_tMailAlert.Location = New System.Drawing.Point(403, 263)
        Me.PostExport_tMailAlert.Margin = New System.Windows.Forms.Padding(0)
        Me.PostExport_tMailAlert.Name = "PostExport_tMailAlert"
        Me.PostExport_tMailAlert.Size = New System.Drawing.Size(238, 20)
        Me.PostExport_tMailAlert.TabIndex = 8
        '
        'PostExport_bInitErrLoop
        '
        Me.TableLayoutPanel2.SetColumnSpan(Me.PostExport_bInitErrLoop, 2)
        Me.PostExport_bInitErrLoop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PostExport_bInitErrLoop.Location = New System.Drawing.Point(20, 283)
        Me.PostExport_bInitErrLoop.Margin = New System.Windows.Forms.Padding(0)
        Me.PostExport_bInitErrLoop.Name = "PostExport_bInitErrLoop"
        Me.PostExport_bInitErrLoop.Size = New System.Drawing.Size(210, 23)
        Me.PostExport_bInitErrLoop.TabIndex = 9
        Me.PostExport_bInitErrLoop.Text = "Réinitialiser la boucle d'erreur"
        Me.PostExport_bInitErrLoop.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.SplitContainer3)
        Me.TabPage3.ImageIndex = 7
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(775, 530)
        Me.TabPage3.TabIndex = 7
        Me.TabPage3.Text = "Historique"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'SplitContainer3
        '
        Me.SplitContainer3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.History_dgvGrid)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.History_tLog)
        Me.SplitContainer3.Size = New System.Drawing.Size(769, 524)
        Me.SplitContainer3.SplitterDistance = 361
        Me.SplitContainer3.TabIndex = 1
        '
        'History_dgvGrid
        '
        Me.History_dgvGrid.AllowUserToAddRows = False
        Me.History_dgvGrid.AllowUserToDeleteRows = False
        Me.History_dgvGrid.AllowUserToOrderColumns = True
        Me.History_dgvGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.History_dgvGrid.ContextMenuStrip = Me.History_cms_dgv
        Me.History_dgvGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.History_dgvGrid.Location = New System.Drawing.Point(0, 0)
        Me.History_dgvGrid.Name = "History_dgvGrid"
        Me.History_dgvGrid.ReadOnly = True
        Me.History_dgvGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.History_dgvGrid.Size = New System.Drawing.Size(767, 359)
        Me.History_dgvGrid.TabIndex = 0
        '
        'History_cms_dgv
        '
        Me.History_cms_dgv.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ActualiserToolStripMenuItem})
        Me.History_cms_dgv.Name = "History_cms_dgv"
        Me.History_cms_dgv.Size = New System.Drawing.Size(127, 26)
        Me.History_cms_dgv.Text = "Actualiser"
        '
        'ActualiserToolStripMenuItem
        '
        Me.ActualiserToolStripMenuItem.Name = "ActualiserToolStripMenuItem"
        Me.ActualiserToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ActualiserToolStripMenuItem.Text = "Actualiser"
        '
        'History_tLog
        '
        Me.History_tLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.History_tLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.History_tLog.Location = New System.Drawing.Point(0, 0)
        Me.History_tLog.Multiline = True
        Me.History_tLog.Name = "History_tLog"
        Me.History_tLog.ReadOnly = True
        Me.History_tLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.History_tLog.Size = New System.Drawing.Size(767, 157)
        Me.History_tLog.TabIndex = 0
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Red
        Me.ImageList2.Images.SetKeyName(0, "CrystalReport.png")
        Me.ImageList2.Images.SetKeyName(1, "48px-Crystal_Clear_app_Community_Help.png")
        Me.ImageList2.Images.SetKeyName(2, "48px-Crystal_Clear_app_xfmail.png")
        Me.ImageList2.Images.SetKeyName(3, "48px-Crystal_Clear_mimetype_kmultiple.png")
        Me.ImageList2.Images.SetKeyName(4, "48px-Crystal_Clear_app_kjobviewer.png")
        Me.ImageList2.Images.SetKeyName(5, "48px-Crystal_Clear_mimetype_binary.png")
        Me.ImageList2.Images.SetKeyName(6, "piece-jointe-icone-7940-16.png")
        Me.ImageList2.Images.SetKeyName(7, "48px-Crystal_Clear_action_history.png")
        '
        'TableLayoutPanel10
        '
        Me.TableLayoutPanel10.AutoSize = True
        Me.TableLayoutPanel10.ColumnCount = 5
        Me.TableLayoutPanel10.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel10.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel10.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel10.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel10.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel10.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel10.Controls.Add(Me.cbCnxType, 4, 1)
        Me.TableLayoutPanel10.Controls.Add(Me.tbExportName, 1, 0)
        Me.TableLayoutPanel10.Controls.Add(Me.lCnxType, 2, 1)
        Me.TableLayoutPanel10.Controls.Add(Me.cbDatabase, 4, 0)
        Me.TableLayoutPanel10.Controls.Add(Me.Label16, 3, 0)
        Me.TableLayoutPanel10.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel10.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel10.Name = "TableLayoutPanel10"
        Me.TableLayoutPanel10.RowCount = 2
        Me.TableLayoutPanel10.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel10.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel10.Size = New System.Drawing.Size(764, 54)
        Me.TableLayoutPanel10.TabIndex = 112
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 27)
        Me.Label1.TabIndex = 107
        Me.Label1.Text = "Nom de l'export :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbCnxType
        '
        Me.cbCnxType.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbCnxType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCnxType.Enabled = False
        Me.cbCnxType.FormattingEnabled = True
        Me.cbCnxType.Items.AddRange(New Object() {"Principale", "De lecture déportée"})
        Me.cbCnxType.Location = New System.Drawing.Point(425, 30)
        Me.cbCnxType.Name = "cbCnxType"
        Me.cbCnxType.Size = New System.Drawing.Size(336, 21)
        Me.cbCnxType.TabIndex = 110
        '
        'tbExportName
        '
        Me.TableLayoutPanel10.SetColumnSpan(Me.tbExportName, 2)
        Me.tbExportName.Dock = System.Windows.Forms.DockStyle.Top
        Me.tbExportName.Location = New System.Drawing.Point(95, 3)
        Me.tbExportName.MaxLength = 100
        Me.tbExportName.Name = "tbExportName"
        Me.tbExportName.Size = New System.Drawing.Size(226, 20)
        Me.tbExportName.TabIndex = 1
        '
        'lCnxType
        '
        Me.lCnxType.AutoSize = True
        Me.TableLayoutPanel10.SetColumnSpan(Me.lCnxType, 2)
        Me.lCnxType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lCnxType.Enabled = False
        Me.lCnxType.Location = New System.Drawing.Point(211, 27)
        Me.lCnxType.Name = "lCnxType"
        Me.lCnxType.Size = New System.Drawing.Size(208, 27)
        Me.lCnxType.TabIndex = 111
        Me.lCnxType.Text = "Le fichier utilisera la connexion :"
        Me.lCnxType.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbDatabase
        '
        Me.cbDatabase.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbDatabase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDatabase.FormattingEnabled = True
        Me.cbDatabase.Location = New System.Drawing.Point(425, 3)
        Me.cbDatabase.Name = "cbDatabase"
        Me.cbDatabase.Size = New System.Drawing.Size(336, 21)
        Me.cbDatabase.TabIndex = 2
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label16.Location = New System.Drawing.Point(327, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(92, 27)
        Me.Label16.TabIndex = 109
        Me.Label16.Text = "Sur la connexion :"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 13)
        Me.Label3.TabIndex = 103
        Me.Label3.Text = "Fichier RPT : "
        '
        'bParRPT
        '
        Me.bParRPT.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bParRPT.Location = New System.Drawing.Point(737, 13)
        Me.bParRPT.Name = "bParRPT"
        Me.bParRPT.Size = New System.Drawing.Size(27, 20)
        Me.bParRPT.TabIndex = 2
        Me.bParRPT.Text = "..."
        Me.bParRPT.UseVisualStyleBackColor = True
        '
        'tbCRFile
        '
        Me.tbCRFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCRFile.Location = New System.Drawing.Point(84, 13)
        Me.tbCRFile.Name = "tbCRFile"
        Me.tbCRFile.Size = New System.Drawing.Size(647, 20)
        Me.tbCRFile.TabIndex = 1
        '
        'ilCnxBase
        '
        Me.ilCnxBase.ImageStream = CType(resources.GetObject("ilCnxBase.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilCnxBase.TransparentColor = System.Drawing.Color.Transparent
        Me.ilCnxBase.Images.SetKeyName(0, "Boule_verte_16_fg.gif")
        Me.ilCnxBase.Images.SetKeyName(1, "Boule_rouge_16_fg.gif")
        Me.ilCnxBase.Images.SetKeyName(2, "Boule_jaune_16_fg.gif")
        Me.ilCnxBase.Images.SetKeyName(3, "Boule_grise_16_fg.gif")
        '
        'OFD_RPT
        '
        Me.OFD_RPT.FileName = "OpenFileDialog1"
        '
        'bEnr
        '
        Me.bEnr.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bEnr.Location = New System.Drawing.Point(2, 307)
        Me.bEnr.Name = "bEnr"
        Me.bEnr.Size = New System.Drawing.Size(87, 40)
        Me.bEnr.TabIndex = 102
        Me.bEnr.Text = "<-- Ajouter"
        Me.bEnr.UseVisualStyleBackColor = True
        '
        'bSup
        '
        Me.bSup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bSup.Location = New System.Drawing.Point(2, 353)
        Me.bSup.Name = "bSup"
        Me.bSup.Size = New System.Drawing.Size(87, 23)
        Me.bSup.TabIndex = 103
        Me.bSup.Text = "Supprimer"
        Me.bSup.UseVisualStyleBackColor = True
        '
        'bDup
        '
        Me.bDup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDup.Location = New System.Drawing.Point(2, 382)
        Me.bDup.Name = "bDup"
        Me.bDup.Size = New System.Drawing.Size(87, 23)
        Me.bDup.TabIndex = 104
        Me.bDup.Text = "Dupliquer"
        Me.bDup.UseVisualStyleBackColor = True
        '
        'bExe
        '
        Me.bExe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExe.Location = New System.Drawing.Point(2, 411)
        Me.bExe.Name = "bExe"
        Me.bExe.Size = New System.Drawing.Size(87, 23)
        Me.bExe.TabIndex = 105
        Me.bExe.Text = "Exécuter"
        Me.bExe.UseVisualStyleBackColor = True
        '
        'tvTache
        '
        Me.tvTache.ContextMenuStrip = Me.TreeView_cms
        Me.tvTache.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvTache.HideSelection = False
        Me.tvTache.ImageIndex = 0
        Me.tvTache.ImageList = Me.ImageList1
        Me.tvTache.Location = New System.Drawing.Point(0, 0)
        Me.tvTache.Margin = New System.Windows.Forms.Padding(0)
        Me.tvTache.Name = "tvTache"
        Me.tvTache.SelectedImageIndex = 0
        Me.tvTache.ShowNodeToolTips = True
        Me.tvTache.Size = New System.Drawing.Size(248, 526)
        Me.tvTache.TabIndex = 106
        '
        'TreeView_cms
        '
        Me.TreeView_cms.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ActualiserToolStripMenuItem1, Me.ExpandAllToolStripMenuItem, Me.CollapseAllToolStripMenuItem})
        Me.TreeView_cms.Name = "TreeView_cms"
        Me.TreeView_cms.Size = New System.Drawing.Size(160, 70)
        '
        'ActualiserToolStripMenuItem1
        '
        Me.ActualiserToolStripMenuItem1.Name = "ActualiserToolStripMenuItem1"
        Me.ActualiserToolStripMenuItem1.Size = New System.Drawing.Size(159, 22)
        Me.ActualiserToolStripMenuItem1.Text = "Actualiser"
        '
        'ExpandAllToolStripMenuItem
        '
        Me.ExpandAllToolStripMenuItem.Name = "ExpandAllToolStripMenuItem"
        Me.ExpandAllToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.ExpandAllToolStripMenuItem.Text = "Développer tout"
        '
        'CollapseAllToolStripMenuItem
        '
        Me.CollapseAllToolStripMenuItem.Name = "CollapseAllToolStripMenuItem"
        Me.CollapseAllToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.CollapseAllToolStripMenuItem.Text = "Réduire tout"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "48px-Crystal_Clear_app_kwrite.png")
        Me.ImageList1.Images.SetKeyName(1, "48px-Crystal_Clear_app_date.png")
        Me.ImageList1.Images.SetKeyName(2, "CrystalReport.bmp")
        Me.ImageList1.Images.SetKeyName(3, "48px-Crystal_Clear_app_email.png")
        Me.ImageList1.Images.SetKeyName(4, "48px-Crystal_Clear_app_clock.png")
        '
        'gbTache
        '
        Me.gbTache.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbTache.Controls.Add(Me.mtbTimeOut)
        Me.gbTache.Controls.Add(Me.Label12)
        Me.gbTache.Controls.Add(Me.tbTasksName)
        Me.gbTache.Controls.Add(Me.Label2)
        Me.gbTache.Location = New System.Drawing.Point(90, 0)
        Me.gbTache.Name = "gbTache"
        Me.gbTache.Size = New System.Drawing.Size(770, 630)
        Me.gbTache.TabIndex = 107
        Me.gbTache.TabStop = False
        Me.gbTache.Text = "Tâche"
        '
        'mtbTimeOut
        '
        Me.mtbTimeOut.Location = New System.Drawing.Point(252, 38)
        Me.mtbTimeOut.Mask = "99999"
        Me.mtbTimeOut.Name = "mtbTimeOut"
        Me.mtbTimeOut.Size = New System.Drawing.Size(37, 20)
        Me.mtbTimeOut.TabIndex = 102
        Me.mtbTimeOut.ValidatingType = GetType(Integer)
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 41)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(227, 13)
        Me.Label12.TabIndex = 100
        Me.Label12.Text = "Durée du TimeOut d'éxécution (en secondes) :"
        '
        'bSearch
        '
        Me.bSearch.Location = New System.Drawing.Point(2, 2)
        Me.bSearch.Name = "bSearch"
        Me.bSearch.Size = New System.Drawing.Size(87, 39)
        Me.bSearch.TabIndex = 112
        Me.bSearch.Text = "Rechercher"
        Me.bSearch.UseVisualStyleBackColor = True
        '
        'bNewFichier
        '
        Me.bNewFichier.Enabled = False
        Me.bNewFichier.Location = New System.Drawing.Point(2, 169)
        Me.bNewFichier.Name = "bNewFichier"
        Me.bNewFichier.Size = New System.Drawing.Size(87, 39)
        Me.bNewFichier.TabIndex = 114
        Me.bNewFichier.Text = "Nouveau fichier"
        Me.bNewFichier.UseVisualStyleBackColor = True
        '
        'bNewPlanif
        '
        Me.bNewPlanif.Enabled = False
        Me.bNewPlanif.Location = New System.Drawing.Point(2, 124)
        Me.bNewPlanif.Name = "bNewPlanif"
        Me.bNewPlanif.Size = New System.Drawing.Size(87, 39)
        Me.bNewPlanif.TabIndex = 113
        Me.bNewPlanif.Text = "Nouvelle planification"
        Me.bNewPlanif.UseVisualStyleBackColor = True
        '
        'bNewTache
        '
        Me.bNewTache.Location = New System.Drawing.Point(2, 79)
        Me.bNewTache.Name = "bNewTache"
        Me.bNewTache.Size = New System.Drawing.Size(87, 39)
        Me.bNewTache.TabIndex = 112
        Me.bNewTache.Text = "Nouvelle tâche"
        Me.bNewTache.UseVisualStyleBackColor = True
        '
        'gbFile
        '
        Me.gbFile.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbFile.Controls.Add(Me.Label3)
        Me.gbFile.Controls.Add(Me.tbCRFile)
        Me.gbFile.Controls.Add(Me.bParRPT)
        Me.gbFile.Location = New System.Drawing.Point(90, 0)
        Me.gbFile.Name = "gbFile"
        Me.gbFile.Size = New System.Drawing.Size(770, 630)
        Me.gbFile.TabIndex = 108
        Me.gbFile.TabStop = False
        Me.gbFile.Text = "Fichier RPT"
        Me.gbFile.Visible = False
        '
        'bNewExport
        '
        Me.bNewExport.Enabled = False
        Me.bNewExport.Location = New System.Drawing.Point(2, 214)
        Me.bNewExport.Name = "bNewExport"
        Me.bNewExport.Size = New System.Drawing.Size(87, 39)
        Me.bNewExport.TabIndex = 106
        Me.bNewExport.Text = "Nouvel export"
        Me.bNewExport.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'tvTacheWait
        '
        Me.tvTacheWait.HideSelection = False
        Me.tvTacheWait.ImageIndex = 0
        Me.tvTacheWait.ImageList = Me.ImageList1
        Me.tvTacheWait.Location = New System.Drawing.Point(0, 0)
        Me.tvTacheWait.Margin = New System.Windows.Forms.Padding(0)
        Me.tvTacheWait.Name = "tvTacheWait"
        TreeNode6.ImageIndex = 4
        TreeNode6.Name = "wait"
        TreeNode6.Text = "Chargement en cours"
        Me.tvTacheWait.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode6})
        Me.tvTacheWait.SelectedImageIndex = 4
        Me.tvTacheWait.ShowNodeToolTips = True
        Me.tvTacheWait.Size = New System.Drawing.Size(246, 523)
        Me.tvTacheWait.TabIndex = 116
        Me.tvTacheWait.Visible = False
        '
        'OFD_Attachments
        '
        Me.OFD_Attachments.FileName = "OpenFileDialog1"
        '
        'SplitContainerForm1
        '
        Me.SplitContainerForm1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerForm1.IsSplitterFixed = True
        Me.SplitContainerForm1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerForm1.Name = "SplitContainerForm1"
        Me.SplitContainerForm1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerForm1.Panel1
        '
        Me.SplitContainerForm1.Panel1.Controls.Add(Me.MenuStrip1)
        '
        'SplitContainerForm1.Panel2
        '
        Me.SplitContainerForm1.Panel2.Controls.Add(Me.SplitContainerForm2)
        Me.SplitContainerForm1.Size = New System.Drawing.Size(1115, 661)
        Me.SplitContainerForm1.SplitterDistance = 25
        Me.SplitContainerForm1.TabIndex = 118
        '
        'SplitContainerForm2
        '
        Me.SplitContainerForm2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.SplitContainerForm2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerForm2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerForm2.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitContainerForm2.Name = "SplitContainerForm2"
        '
        'SplitContainerForm2.Panel1
        '
        Me.SplitContainerForm2.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainerForm2.Panel1.Controls.Add(Me.SplitContainerForm3)
        Me.SplitContainerForm2.Panel1MinSize = 248
        '
        'SplitContainerForm2.Panel2
        '
        Me.SplitContainerForm2.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.gbTache)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.gbExport)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.gbPlanif)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.gbFile)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bExeAll)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bNewExport)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bNewFichier)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bNewPlanif)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bExe)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bSearch)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bNewTache)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bEnr)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bDup)
        Me.SplitContainerForm2.Panel2.Controls.Add(Me.bSup)
        Me.SplitContainerForm2.Size = New System.Drawing.Size(1115, 632)
        Me.SplitContainerForm2.SplitterDistance = 248
        Me.SplitContainerForm2.SplitterWidth = 1
        Me.SplitContainerForm2.TabIndex = 117
        '
        'SplitContainerForm3
        '
        Me.SplitContainerForm3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerForm3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainerForm3.IsSplitterFixed = True
        Me.SplitContainerForm3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerForm3.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitContainerForm3.Name = "SplitContainerForm3"
        Me.SplitContainerForm3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerForm3.Panel1
        '
        Me.SplitContainerForm3.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainerForm3.Panel1.Controls.Add(Me.tvTache)
        Me.SplitContainerForm3.Panel1.Controls.Add(Me.tvTacheWait)
        Me.SplitContainerForm3.Panel1MinSize = 100
        '
        'SplitContainerForm3.Panel2
        '
        Me.SplitContainerForm3.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainerForm3.Panel2.Controls.Add(Me.GroupBox9)
        Me.SplitContainerForm3.Panel2MinSize = 100
        Me.SplitContainerForm3.Size = New System.Drawing.Size(248, 632)
        Me.SplitContainerForm3.SplitterDistance = 526
        Me.SplitContainerForm3.SplitterWidth = 1
        Me.SplitContainerForm3.TabIndex = 117
        '
        'frmPlanif
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1115, 661)
        Me.Controls.Add(Me.SplitContainerForm1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmPlanif"
        Me.Text = "Planificateur d'états Crystal Report"
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        CType(Me.StatutService, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.gbPlanif.ResumeLayout(False)
        Me.gbPlanif.PerformLayout()
        CType(Me.dgvSeq, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbJours.ResumeLayout(False)
        Me.gbJours.PerformLayout()
        Me.gbExport.ResumeLayout(False)
        Me.gbExport.PerformLayout()
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.dgvParams, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage8.ResumeLayout(False)
        CType(Me.dgvUsersSAP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        CType(Me.dgvemail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel5.ResumeLayout(False)
        Me.TableLayoutPanel5.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TableLayoutPanel6.ResumeLayout(False)
        Me.TableLayoutPanel6.PerformLayout()
        Me.gbSupHTML.ResumeLayout(False)
        Me.gbSupHTML.PerformLayout()
        Me.TableLayoutPanel7.ResumeLayout(False)
        Me.TableLayoutPanel7.PerformLayout()
        Me.TabPage7.ResumeLayout(False)
        Me.TabPage7.PerformLayout()
        Me.TableLayoutPanel8.ResumeLayout(False)
        Me.TableLayoutPanel8.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.gbAttachmentsSQL.ResumeLayout(False)
        Me.gbAttachmentsSQL.PerformLayout()
        Me.gbAttachmentsManual.ResumeLayout(False)
        Me.gbAttachmentsManual.PerformLayout()
        Me.TableLayoutPanel9.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        CType(Me.PostExport_nudNbMax, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.Panel2.PerformLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.History_dgvGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.History_cms_dgv.ResumeLayout(False)
        Me.TableLayoutPanel10.ResumeLayout(False)
        Me.TableLayoutPanel10.PerformLayout()
        Me.TreeView_cms.ResumeLayout(False)
        Me.gbTache.ResumeLayout(False)
        Me.gbTache.PerformLayout()
        Me.gbFile.ResumeLayout(False)
        Me.gbFile.PerformLayout()
        Me.SplitContainerForm1.Panel1.ResumeLayout(False)
        Me.SplitContainerForm1.Panel1.PerformLayout()
        Me.SplitContainerForm1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerForm1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerForm1.ResumeLayout(False)
        Me.SplitContainerForm2.Panel1.ResumeLayout(False)
        Me.SplitContainerForm2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerForm2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerForm2.ResumeLayout(False)
        Me.SplitContainerForm3.Panel1.ResumeLayout(False)
        Me.SplitContainerForm3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerForm3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerForm3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
