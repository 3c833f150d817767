<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlanifCnxSQL
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.tServerName = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cbServerType = New System.Windows.Forms.ComboBox
        Me.cbCnxSec = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.tbLog = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.tbPass = New System.Windows.Forms.TextBox
        Me.bOK = New System.Windows.Forms.Button
        Me.bAnnuler = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Serveur :"
        '
        'tServerName
        '
        Me.tServerName.Location = New System.Drawing.Point(120, 12)
        Me.tServerName.Name = "tServerName"
        Me.tServerName.Size = New System.Drawing.Size(200, 20)
        Me.tServerName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Type de serveur :"
        '
        'cbServerType
        '
        Me.cbServerType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbServerType.FormattingEnabled = True
        Me.cbServerType.Location = New System.Drawing.Point(120, 38)
        Me.cbServerType.Name = "cbServerType"
        Me.cbServerType.Size = New System.Drawing.Size(200, 21)
        Me.cbServerType.TabIndex = 3
        '
        'cbCnxSec
        '
        Me.cbCnxSec.AutoSize = True
        Me.cbCnxSec.Location = New System.Drawing.Point(120, 65)
        Me.cbCnxSec.Name = "cbCnxSec"
        Me.cbCnxSec.Size = New System.Drawing.Size(143, 17)
        Me.cbCnxSec.TabIndex = 4
        Me.cbCnxSec.Text = "Authentification windows"
        Me.cbCnxSec.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 91)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Login :"
        '
        'tbLog
        '
        Me.tbLog.Location = New System.Drawing.Point(120, 88)
        Me.tbLog.Name = "tbLog"
        Me.tbLog.Size = New System.Drawing.Size(200, 20)
        Me.tbLog.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 117)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Mot de passe :"
        '
        'tbPass
        '
        Me.tbPass.Location = New System.Drawing.Point(120, 114)
        Me.tbPass.Name = "tbPass"
        Me.tbPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbPass.Size = New System.Drawing.Size(200, 20)
        Me.tbPass.TabIndex = 8
        '
        'bOK
        '
        Me.bOK.Location = New System.Drawing.Point(104, 148)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(105, 29)
        Me.bOK.TabIndex = 9
        Me.bOK.Text = "&OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bAnnuler
        '
        Me.bAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bAnnuler.Location = New System.Drawing.Point(215, 148)
        Me.bAnnuler.Name = "bAnnuler"
        Me.bAnnuler.Size = New System.Drawing.Size(105, 29)
        Me.bAnnuler.TabIndex = 10
        Me.bAnnuler.Text = "&Annuler"
        Me.bAnnuler.UseVisualStyleBackColor = True
        '
        'frmPlanifCnxSQL
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bAnnuler
        Me.ClientSize = New System.Drawing.Size(334, 189)
        Me.Controls.Add(Me.bAnnuler)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.tbPass)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbLog)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbCnxSec)
        Me.Controls.Add(Me.cbServerType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tServerName)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPlanifCnxSQL"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Connexion à la base de paramétrage"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbServerType As System.Windows.Forms.ComboBox
    Friend WithEvents cbCnxSec As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbLog As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbPass As System.Windows.Forms.TextBox
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bAnnuler As System.Windows.Forms.Button
End Class
