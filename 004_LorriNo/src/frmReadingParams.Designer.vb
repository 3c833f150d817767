<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReadingParams
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReadingParams))
        Me.tSQLServer2 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tSQLPassword2 = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.tSQLLogin2 = New System.Windows.Forms.TextBox()
        Me.bTester2 = New System.Windows.Forms.Button()
        Me.bEnd = New System.Windows.Forms.Button()
        Me.bAnnuler = New System.Windows.Forms.Button()
        Me.cReadingActive = New System.Windows.Forms.CheckBox()
        Me.tPort = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'tSQLServer2
        '
        Me.tSQLServer2.Enabled = False
        Me.tSQLServer2.Location = New System.Drawing.Point(132, 30)
        Me.tSQLServer2.Name = "tSQLServer2"
        Me.tSQLServer2.Size = New System.Drawing.Size(130, 20)
        Me.tSQLServer2.TabIndex = 32
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 33)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(89, 13)
        Me.Label9.TabIndex = 38
        Me.Label9.Text = "Serveur  / Port :  "
        '
        'tSQLPassword2
        '
        Me.tSQLPassword2.Enabled = False
        Me.tSQLPassword2.Location = New System.Drawing.Point(132, 94)
        Me.tSQLPassword2.Name = "tSQLPassword2"
        Me.tSQLPassword2.Size = New System.Drawing.Size(130, 20)
        Me.tSQLPassword2.TabIndex = 36
        Me.tSQLPassword2.UseSystemPasswordChar = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(69, 97)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(62, 13)
        Me.Label14.TabIndex = 41
        Me.Label14.Text = "Password : "
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(87, 71)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(39, 13)
        Me.Label15.TabIndex = 40
        Me.Label15.Text = "Login :"
        '
        'tSQLLogin2
        '
        Me.tSQLLogin2.Enabled = False
        Me.tSQLLogin2.Location = New System.Drawing.Point(132, 70)
        Me.tSQLLogin2.Name = "tSQLLogin2"
        Me.tSQLLogin2.Size = New System.Drawing.Size(130, 20)
        Me.tSQLLogin2.TabIndex = 35
        '
        'bTester2
        '
        Me.bTester2.Location = New System.Drawing.Point(12, 131)
        Me.bTester2.Name = "bTester2"
        Me.bTester2.Size = New System.Drawing.Size(69, 29)
        Me.bTester2.TabIndex = 51
        Me.bTester2.Text = "&Tester"
        Me.bTester2.UseVisualStyleBackColor = True
        '
        'bEnd
        '
        Me.bEnd.Location = New System.Drawing.Point(183, 131)
        Me.bEnd.Name = "bEnd"
        Me.bEnd.Size = New System.Drawing.Size(137, 30)
        Me.bEnd.TabIndex = 52
        Me.bEnd.Text = "Sauvegarder et fermer"
        Me.bEnd.UseVisualStyleBackColor = True
        '
        'bAnnuler
        '
        Me.bAnnuler.Location = New System.Drawing.Point(87, 131)
        Me.bAnnuler.Name = "bAnnuler"
        Me.bAnnuler.Size = New System.Drawing.Size(90, 30)
        Me.bAnnuler.TabIndex = 53
        Me.bAnnuler.Text = "Annuler"
        Me.bAnnuler.UseVisualStyleBackColor = True
        '
        'cReadingActive
        '
        Me.cReadingActive.AutoSize = True
        Me.cReadingActive.Location = New System.Drawing.Point(12, 3)
        Me.cReadingActive.Name = "cReadingActive"
        Me.cReadingActive.Size = New System.Drawing.Size(205, 17)
        Me.cReadingActive.TabIndex = 54
        Me.cReadingActive.Text = "Activer la connexion de lecture HANA"
        Me.cReadingActive.UseVisualStyleBackColor = True
        '
        'tPort
        '
        Me.tPort.Enabled = False
        Me.tPort.Location = New System.Drawing.Point(273, 30)
        Me.tPort.Name = "tPort"
        Me.tPort.Size = New System.Drawing.Size(47, 20)
        Me.tPort.TabIndex = 55
        '
        'frmReadingParams
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 180)
        Me.Controls.Add(Me.tPort)
        Me.Controls.Add(Me.cReadingActive)
        Me.Controls.Add(Me.bAnnuler)
        Me.Controls.Add(Me.bEnd)
        Me.Controls.Add(Me.bTester2)
        Me.Controls.Add(Me.tSQLServer2)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.tSQLPassword2)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.tSQLLogin2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmReadingParams"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Définition de la connexion B1A"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents bTester2 As System.Windows.Forms.Button
    Friend WithEvents bEnd As System.Windows.Forms.Button
    Friend WithEvents bAnnuler As System.Windows.Forms.Button
    Public WithEvents tSQLServer2 As System.Windows.Forms.TextBox
    Public WithEvents tSQLPassword2 As System.Windows.Forms.TextBox
    Public WithEvents tSQLLogin2 As System.Windows.Forms.TextBox
    Public WithEvents cReadingActive As System.Windows.Forms.CheckBox
    Public WithEvents tPort As System.Windows.Forms.TextBox
End Class
