<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuPrincipal
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMenuPrincipal))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bOuvrir = New System.Windows.Forms.Button()
        Me.bParametres = New System.Windows.Forms.Button()
        Me.bPlanifier = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.bFermer = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.bGuide = New System.Windows.Forms.Button()
        Me.bAPropos = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(58, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(455, 32)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Vous n'avez transmis aucun paramètres à B1-CrystalBox, que souhaitez vous faire ?"
        '
        'bOuvrir
        '
        Me.bOuvrir.Location = New System.Drawing.Point(94, 48)
        Me.bOuvrir.Name = "bOuvrir"
        Me.bOuvrir.Size = New System.Drawing.Size(369, 40)
        Me.bOuvrir.TabIndex = 1
        Me.bOuvrir.Text = "&Consulter un état"
        Me.bOuvrir.UseVisualStyleBackColor = True
        '
        'bParametres
        '
        Me.bParametres.Location = New System.Drawing.Point(11, 177)
        Me.bParametres.Name = "bParametres"
        Me.bParametres.Size = New System.Drawing.Size(105, 32)
        Me.bParametres.TabIndex = 2
        Me.bParametres.Text = "Paramètres..."
        Me.bParametres.UseVisualStyleBackColor = True
        '
        'bPlanifier
        '
        Me.bPlanifier.Location = New System.Drawing.Point(94, 104)
        Me.bPlanifier.Name = "bPlanifier"
        Me.bPlanifier.Size = New System.Drawing.Size(369, 40)
        Me.bPlanifier.TabIndex = 3
        Me.bPlanifier.Text = "&Planifier l'envoi d'un état par mail"
        Me.bPlanifier.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.B1_CrystalBox
        Me.PictureBox1.Location = New System.Drawing.Point(20, 10)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'bFermer
        '
        Me.bFermer.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bFermer.Location = New System.Drawing.Point(390, 177)
        Me.bFermer.Name = "bFermer"
        Me.bFermer.Size = New System.Drawing.Size(123, 32)
        Me.bFermer.TabIndex = 5
        Me.bFermer.Text = "&Fermer"
        Me.bFermer.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'bGuide
        '
        Me.bGuide.Location = New System.Drawing.Point(122, 177)
        Me.bGuide.Name = "bGuide"
        Me.bGuide.Size = New System.Drawing.Size(113, 32)
        Me.bGuide.TabIndex = 14
        Me.bGuide.Text = "Guide d'utilisation..."
        Me.bGuide.UseVisualStyleBackColor = True
        '
        'bAPropos
        '
        Me.bAPropos.Location = New System.Drawing.Point(241, 177)
        Me.bAPropos.Name = "bAPropos"
        Me.bAPropos.Size = New System.Drawing.Size(105, 32)
        Me.bAPropos.TabIndex = 13
        Me.bAPropos.Text = "A Propos..."
        Me.bAPropos.UseVisualStyleBackColor = True
        '
        'frmMenuPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bFermer
        Me.ClientSize = New System.Drawing.Size(537, 234)
        Me.Controls.Add(Me.bGuide)
        Me.Controls.Add(Me.bAPropos)
        Me.Controls.Add(Me.bFermer)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.bPlanifier)
        Me.Controls.Add(Me.bParametres)
        Me.Controls.Add(Me.bOuvrir)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMenuPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "B1-CrystalBox"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bOuvrir As System.Windows.Forms.Button
    Friend WithEvents bParametres As System.Windows.Forms.Button
    Friend WithEvents bPlanifier As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents bFermer As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents bGuide As System.Windows.Forms.Button
    Friend WithEvents bAPropos As System.Windows.Forms.Button
End Class
