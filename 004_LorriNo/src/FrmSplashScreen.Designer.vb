<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public NotInheritable Class FrmSplashScreen
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents MainLayoutPanel As System.Windows.Forms.TableLayoutPanel

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSplashScreen))
        Me.MainLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.RichTextBox2 = New System.Windows.Forms.RichTextBox()
        Me.RichTextBox3 = New System.Windows.Forms.RichTextBox()
        Me.tUptoDate = New System.Windows.Forms.RichTextBox()
        Me.tlauc = New System.Windows.Forms.RichTextBox()
        Me.ImageCon = New System.Windows.Forms.PictureBox()
        Me.ImageFound = New System.Windows.Forms.PictureBox()
        Me.ImageUpToDate = New System.Windows.Forms.PictureBox()
        Me.ImageLaunch = New System.Windows.Forms.PictureBox()
        Me.tLoading = New System.Windows.Forms.RichTextBox()
        Me.tUpdate = New System.Windows.Forms.RichTextBox()
        Me.ImageUpdate = New System.Windows.Forms.PictureBox()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.MainLayoutPanel.SuspendLayout()
        CType(Me.ImageCon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageFound, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageUpToDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageLaunch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ImageUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainLayoutPanel
        '
        Me.MainLayoutPanel.BackColor = System.Drawing.SystemColors.Control
        Me.MainLayoutPanel.BackgroundImage = CType(resources.GetObject("MainLayoutPanel.BackgroundImage"), System.Drawing.Image)
        Me.MainLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.MainLayoutPanel.ColumnCount = 3
        Me.MainLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.MainLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 70.0!))
        Me.MainLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.MainLayoutPanel.Controls.Add(Me.RichTextBox2, 1, 4)
        Me.MainLayoutPanel.Controls.Add(Me.RichTextBox3, 1, 5)
        Me.MainLayoutPanel.Controls.Add(Me.tUptoDate, 1, 7)
        Me.MainLayoutPanel.Controls.Add(Me.tlauc, 1, 8)
        Me.MainLayoutPanel.Controls.Add(Me.ImageCon, 2, 4)
        Me.MainLayoutPanel.Controls.Add(Me.ImageFound, 2, 5)
        Me.MainLayoutPanel.Controls.Add(Me.ImageUpToDate, 2, 7)
        Me.MainLayoutPanel.Controls.Add(Me.ImageLaunch, 2, 8)
        Me.MainLayoutPanel.Controls.Add(Me.tLoading, 1, 2)
        Me.MainLayoutPanel.Controls.Add(Me.tUpdate, 1, 6)
        Me.MainLayoutPanel.Controls.Add(Me.ImageUpdate, 2, 6)
        Me.MainLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainLayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainLayoutPanel.Name = "MainLayoutPanel"
        Me.MainLayoutPanel.RowCount = 10
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 143.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.MainLayoutPanel.Size = New System.Drawing.Size(495, 339)
        Me.MainLayoutPanel.TabIndex = 0
        '
        'RichTextBox2
        '
        Me.RichTextBox2.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox2.ForeColor = System.Drawing.Color.Black
        Me.RichTextBox2.Location = New System.Drawing.Point(77, 201)
        Me.RichTextBox2.Name = "RichTextBox2"
        Me.RichTextBox2.ReadOnly = True
        Me.RichTextBox2.Size = New System.Drawing.Size(340, 19)
        Me.RichTextBox2.TabIndex = 6
        Me.RichTextBox2.Text = "Connexion au serveur SAP Business One"
        '
        'RichTextBox3
        '
        Me.RichTextBox3.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox3.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox3.ForeColor = System.Drawing.Color.Black
        Me.RichTextBox3.Location = New System.Drawing.Point(77, 226)
        Me.RichTextBox3.Name = "RichTextBox3"
        Me.RichTextBox3.ReadOnly = True
        Me.RichTextBox3.Size = New System.Drawing.Size(340, 19)
        Me.RichTextBox3.TabIndex = 7
        Me.RichTextBox3.Text = "Recherche de mise à jour"
        '
        'tUptoDate
        '
        Me.tUptoDate.BackColor = System.Drawing.SystemColors.Control
        Me.tUptoDate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tUptoDate.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tUptoDate.ForeColor = System.Drawing.Color.Black
        Me.tUptoDate.Location = New System.Drawing.Point(77, 276)
        Me.tUptoDate.Name = "tUptoDate"
        Me.tUptoDate.ReadOnly = True
        Me.tUptoDate.Size = New System.Drawing.Size(340, 19)
        Me.tUptoDate.TabIndex = 8
        Me.tUptoDate.Text = "L'add-on est à jour"
        '
        'tlauc
        '
        Me.tlauc.BackColor = System.Drawing.SystemColors.Control
        Me.tlauc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlauc.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tlauc.ForeColor = System.Drawing.Color.Black
        Me.tlauc.Location = New System.Drawing.Point(77, 301)
        Me.tlauc.Name = "tlauc"
        Me.tlauc.ReadOnly = True
        Me.tlauc.Size = New System.Drawing.Size(340, 19)
        Me.tlauc.TabIndex = 5
        Me.tlauc.Text = "Lancement de l'add-on"
        '
        'ImageCon
        '
        Me.ImageCon.Image = CType(resources.GetObject("ImageCon.Image"), System.Drawing.Image)
        Me.ImageCon.Location = New System.Drawing.Point(423, 201)
        Me.ImageCon.Name = "ImageCon"
        Me.ImageCon.Size = New System.Drawing.Size(31, 19)
        Me.ImageCon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageCon.TabIndex = 2
        Me.ImageCon.TabStop = False
        '
        'ImageFound
        '
        Me.ImageFound.Image = CType(resources.GetObject("ImageFound.Image"), System.Drawing.Image)
        Me.ImageFound.Location = New System.Drawing.Point(423, 226)
        Me.ImageFound.Name = "ImageFound"
        Me.ImageFound.Size = New System.Drawing.Size(31, 19)
        Me.ImageFound.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageFound.TabIndex = 9
        Me.ImageFound.TabStop = False
        '
        'ImageUpToDate
        '
        Me.ImageUpToDate.Image = CType(resources.GetObject("ImageUpToDate.Image"), System.Drawing.Image)
        Me.ImageUpToDate.Location = New System.Drawing.Point(423, 276)
        Me.ImageUpToDate.Name = "ImageUpToDate"
        Me.ImageUpToDate.Size = New System.Drawing.Size(31, 19)
        Me.ImageUpToDate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageUpToDate.TabIndex = 10
        Me.ImageUpToDate.TabStop = False
        '
        'ImageLaunch
        '
        Me.ImageLaunch.Image = CType(resources.GetObject("ImageLaunch.Image"), System.Drawing.Image)
        Me.ImageLaunch.Location = New System.Drawing.Point(423, 301)
        Me.ImageLaunch.Name = "ImageLaunch"
        Me.ImageLaunch.Size = New System.Drawing.Size(31, 19)
        Me.ImageLaunch.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageLaunch.TabIndex = 11
        Me.ImageLaunch.TabStop = False
        '
        'tLoading
        '
        Me.tLoading.BackColor = System.Drawing.SystemColors.Control
        Me.tLoading.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tLoading.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tLoading.ForeColor = System.Drawing.Color.Black
        Me.tLoading.Location = New System.Drawing.Point(77, 156)
        Me.tLoading.Name = "tLoading"
        Me.tLoading.ReadOnly = True
        Me.tLoading.Size = New System.Drawing.Size(340, 29)
        Me.tLoading.TabIndex = 12
        Me.tLoading.Text = "Chargement de "
        '
        'tUpdate
        '
        Me.tUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.tUpdate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tUpdate.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tUpdate.ForeColor = System.Drawing.Color.Black
        Me.tUpdate.Location = New System.Drawing.Point(77, 251)
        Me.tUpdate.Name = "tUpdate"
        Me.tUpdate.ReadOnly = True
        Me.tUpdate.Size = New System.Drawing.Size(340, 19)
        Me.tUpdate.TabIndex = 13
        Me.tUpdate.Text = ""
        '
        'ImageUpdate
        '
        Me.ImageUpdate.Image = CType(resources.GetObject("ImageUpdate.Image"), System.Drawing.Image)
        Me.ImageUpdate.Location = New System.Drawing.Point(423, 251)
        Me.ImageUpdate.Name = "ImageUpdate"
        Me.ImageUpdate.Size = New System.Drawing.Size(31, 19)
        Me.ImageUpdate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImageUpdate.TabIndex = 14
        Me.ImageUpdate.TabStop = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "TortoiseModified.ico")
        Me.ImageList1.Images.SetKeyName(1, "TortoiseInSubVersion.ico")
        Me.ImageList1.Images.SetKeyName(2, "TortoiseReadOnly.ico")
        '
        'FrmSplashScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(495, 339)
        Me.ControlBox = False
        Me.Controls.Add(Me.MainLayoutPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSplashScreen"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.MainLayoutPanel.ResumeLayout(False)
        CType(Me.ImageCon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageFound, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageUpToDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageLaunch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ImageUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents tlauc As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox2 As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox3 As System.Windows.Forms.RichTextBox
    Friend WithEvents tUptoDate As System.Windows.Forms.RichTextBox
    Friend WithEvents ImageCon As System.Windows.Forms.PictureBox
    Friend WithEvents ImageFound As System.Windows.Forms.PictureBox
    Friend WithEvents ImageUpToDate As System.Windows.Forms.PictureBox
    Friend WithEvents ImageLaunch As System.Windows.Forms.PictureBox
    Friend WithEvents tLoading As System.Windows.Forms.RichTextBox
    Friend WithEvents tUpdate As System.Windows.Forms.RichTextBox
    Friend WithEvents ImageUpdate As System.Windows.Forms.PictureBox
End Class
