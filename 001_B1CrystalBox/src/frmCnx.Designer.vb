<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCnx
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbCnx = New System.Windows.Forms.ListBox()
        Me.bAjouter = New System.Windows.Forms.Button()
        Me.bSupprimer = New System.Windows.Forms.Button()
        Me.bOk = New System.Windows.Forms.Button()
        Me.bAnnuler = New System.Windows.Forms.Button()
        Me.tlpChamps = New System.Windows.Forms.TableLayoutPanel()
        Me.lName = New System.Windows.Forms.Label()
        Me.tName = New System.Windows.Forms.TextBox()
        Me.lPType = New System.Windows.Forms.Label()
        Me.cbPType = New System.Windows.Forms.ComboBox()
        Me.lPServer = New System.Windows.Forms.Label()
        Me.tPServer = New System.Windows.Forms.TextBox()
        Me.lPDB = New System.Windows.Forms.Label()
        Me.tPDB = New System.Windows.Forms.TextBox()
        Me.lPAuthWin = New System.Windows.Forms.Label()
        Me.cPAuthWin = New System.Windows.Forms.CheckBox()
        Me.lPLogin = New System.Windows.Forms.Label()
        Me.tPLogin = New System.Windows.Forms.TextBox()
        Me.lPPass = New System.Windows.Forms.Label()
        Me.tPPass = New System.Windows.Forms.TextBox()
        Me.lSBOUser = New System.Windows.Forms.Label()
        Me.tSBOUser = New System.Windows.Forms.TextBox()
        Me.lSBOPass = New System.Windows.Forms.Label()
        Me.tSBOPass = New System.Windows.Forms.TextBox()
        Me.lSActivated = New System.Windows.Forms.Label()
        Me.cSActivated = New System.Windows.Forms.CheckBox()
        Me.lSType = New System.Windows.Forms.Label()
        Me.cbSType = New System.Windows.Forms.ComboBox()
        Me.lSServer = New System.Windows.Forms.Label()
        Me.tSServer = New System.Windows.Forms.TextBox()
        Me.lSAuthWin = New System.Windows.Forms.Label()
        Me.cSAuthWin = New System.Windows.Forms.CheckBox()
        Me.lSLogin = New System.Windows.Forms.Label()
        Me.tSLogin = New System.Windows.Forms.TextBox()
        Me.lSPass = New System.Windows.Forms.Label()
        Me.tSPass = New System.Windows.Forms.TextBox()
        Me.tlpChamps.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbCnx
        '
        Me.lbCnx.Location = New System.Drawing.Point(12, 12)
        Me.lbCnx.Name = "lbCnx"
        Me.lbCnx.Size = New System.Drawing.Size(180, 420)
        Me.lbCnx.TabIndex = 0
        '
        'bAjouter
        '
        Me.bAjouter.Location = New System.Drawing.Point(12, 440)
        Me.bAjouter.Name = "bAjouter"
        Me.bAjouter.Size = New System.Drawing.Size(87, 26)
        Me.bAjouter.TabIndex = 1
        Me.bAjouter.Text = "A&jouter"
        Me.bAjouter.UseVisualStyleBackColor = True
        '
        'bSupprimer
        '
        Me.bSupprimer.Location = New System.Drawing.Point(105, 440)
        Me.bSupprimer.Name = "bSupprimer"
        Me.bSupprimer.Size = New System.Drawing.Size(87, 26)
        Me.bSupprimer.TabIndex = 2
        Me.bSupprimer.Text = "&Supprimer"
        Me.bSupprimer.UseVisualStyleBackColor = True
        '
        'tlpChamps
        '
        Me.tlpChamps.ColumnCount = 2
        Me.tlpChamps.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
        Me.tlpChamps.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpChamps.Location = New System.Drawing.Point(204, 12)
        Me.tlpChamps.Name = "tlpChamps"
        Me.tlpChamps.RowCount = 15
        Me.tlpChamps.Size = New System.Drawing.Size(420, 420)
        Me.tlpChamps.TabIndex = 3
        Me.tlpChamps.Controls.Add(Me.lName, 0, 0)
        Me.tlpChamps.Controls.Add(Me.tName, 1, 0)
        Me.tlpChamps.Controls.Add(Me.lPType, 0, 1)
        Me.tlpChamps.Controls.Add(Me.cbPType, 1, 1)
        Me.tlpChamps.Controls.Add(Me.lPServer, 0, 2)
        Me.tlpChamps.Controls.Add(Me.tPServer, 1, 2)
        Me.tlpChamps.Controls.Add(Me.lPDB, 0, 3)
        Me.tlpChamps.Controls.Add(Me.tPDB, 1, 3)
        Me.tlpChamps.Controls.Add(Me.lPAuthWin, 0, 4)
        Me.tlpChamps.Controls.Add(Me.cPAuthWin, 1, 4)
        Me.tlpChamps.Controls.Add(Me.lPLogin, 0, 5)
        Me.tlpChamps.Controls.Add(Me.tPLogin, 1, 5)
        Me.tlpChamps.Controls.Add(Me.lPPass, 0, 6)
        Me.tlpChamps.Controls.Add(Me.tPPass, 1, 6)
        Me.tlpChamps.Controls.Add(Me.lSBOUser, 0, 7)
        Me.tlpChamps.Controls.Add(Me.tSBOUser, 1, 7)
        Me.tlpChamps.Controls.Add(Me.lSBOPass, 0, 8)
        Me.tlpChamps.Controls.Add(Me.tSBOPass, 1, 8)
        Me.tlpChamps.Controls.Add(Me.lSActivated, 0, 9)
        Me.tlpChamps.Controls.Add(Me.cSActivated, 1, 9)
        Me.tlpChamps.Controls.Add(Me.lSType, 0, 10)
        Me.tlpChamps.Controls.Add(Me.cbSType, 1, 10)
        Me.tlpChamps.Controls.Add(Me.lSServer, 0, 11)
        Me.tlpChamps.Controls.Add(Me.tSServer, 1, 11)
        Me.tlpChamps.Controls.Add(Me.lSAuthWin, 0, 12)
        Me.tlpChamps.Controls.Add(Me.cSAuthWin, 1, 12)
        Me.tlpChamps.Controls.Add(Me.lSLogin, 0, 13)
        Me.tlpChamps.Controls.Add(Me.tSLogin, 1, 13)
        Me.tlpChamps.Controls.Add(Me.lSPass, 0, 14)
        Me.tlpChamps.Controls.Add(Me.tSPass, 1, 14)
        Me.lName.Name = "lName"
        Me.lName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lName.Text = "Nom :"
        Me.tName.Name = "tName"
        Me.tName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tName.TabIndex = 4
        Me.lPType.Name = "lPType"
        Me.lPType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lPType.Text = "Type de serveur :"
        Me.cbPType.Name = "cbPType"
        Me.cbPType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbPType.TabIndex = 5
        Me.lPServer.Name = "lPServer"
        Me.lPServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lPServer.Text = "Serveur :"
        Me.tPServer.Name = "tPServer"
        Me.tPServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tPServer.TabIndex = 6
        Me.lPDB.Name = "lPDB"
        Me.lPDB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lPDB.Text = "Base de données :"
        Me.tPDB.Name = "tPDB"
        Me.tPDB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tPDB.TabIndex = 7
        Me.lPAuthWin.Name = "lPAuthWin"
        Me.lPAuthWin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cPAuthWin.Name = "cPAuthWin"
        Me.cPAuthWin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cPAuthWin.Text = "Authentification Windows"
        Me.cPAuthWin.TabIndex = 8
        Me.lPLogin.Name = "lPLogin"
        Me.lPLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lPLogin.Text = "Utilisateur SQL :"
        Me.tPLogin.Name = "tPLogin"
        Me.tPLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tPLogin.TabIndex = 9
        Me.lPPass.Name = "lPPass"
        Me.lPPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lPPass.Text = "Mot de passe SQL :"
        Me.tPPass.Name = "tPPass"
        Me.tPPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tPPass.TabIndex = 10
        Me.tPPass.UseSystemPasswordChar = True
        Me.lSBOUser.Name = "lSBOUser"
        Me.lSBOUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSBOUser.Text = "Utilisateur SAP :"
        Me.tSBOUser.Name = "tSBOUser"
        Me.tSBOUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tSBOUser.TabIndex = 11
        Me.lSBOPass.Name = "lSBOPass"
        Me.lSBOPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSBOPass.Text = "Mot de passe SAP :"
        Me.tSBOPass.Name = "tSBOPass"
        Me.tSBOPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tSBOPass.TabIndex = 12
        Me.tSBOPass.UseSystemPasswordChar = True
        Me.lSActivated.Name = "lSActivated"
        Me.lSActivated.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cSActivated.Name = "cSActivated"
        Me.cSActivated.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cSActivated.Text = "Lecture déportée activée"
        Me.cSActivated.TabIndex = 13
        Me.lSType.Name = "lSType"
        Me.lSType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSType.Text = "Type (lecture) :"
        Me.cbSType.Name = "cbSType"
        Me.cbSType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbSType.TabIndex = 14
        Me.lSServer.Name = "lSServer"
        Me.lSServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSServer.Text = "Serveur (lecture) :"
        Me.tSServer.Name = "tSServer"
        Me.tSServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tSServer.TabIndex = 15
        Me.lSAuthWin.Name = "lSAuthWin"
        Me.lSAuthWin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cSAuthWin.Name = "cSAuthWin"
        Me.cSAuthWin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cSAuthWin.Text = "Authentification Windows (lecture)"
        Me.cSAuthWin.TabIndex = 16
        Me.lSLogin.Name = "lSLogin"
        Me.lSLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSLogin.Text = "Utilisateur (lecture) :"
        Me.tSLogin.Name = "tSLogin"
        Me.tSLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tSLogin.TabIndex = 17
        Me.lSPass.Name = "lSPass"
        Me.lSPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lSPass.Text = "Mot de passe (lecture) :"
        Me.tSPass.Name = "tSPass"
        Me.tSPass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tSPass.TabIndex = 18
        Me.tSPass.UseSystemPasswordChar = True
        '
        'bOk
        '
        Me.bOk.Location = New System.Drawing.Point(468, 440)
        Me.bOk.Name = "bOk"
        Me.bOk.Size = New System.Drawing.Size(75, 26)
        Me.bOk.TabIndex = 20
        Me.bOk.Text = "&OK"
        Me.bOk.UseVisualStyleBackColor = True
        '
        'bAnnuler
        '
        Me.bAnnuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bAnnuler.Location = New System.Drawing.Point(549, 440)
        Me.bAnnuler.Name = "bAnnuler"
        Me.bAnnuler.Size = New System.Drawing.Size(75, 26)
        Me.bAnnuler.TabIndex = 21
        Me.bAnnuler.Text = "&Annuler"
        Me.bAnnuler.UseVisualStyleBackColor = True
        '
        'frmCnx
        '
        Me.AcceptButton = Me.bOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bAnnuler
        Me.ClientSize = New System.Drawing.Size(636, 478)
        Me.Controls.Add(Me.tlpChamps)
        Me.Controls.Add(Me.bAnnuler)
        Me.Controls.Add(Me.bOk)
        Me.Controls.Add(Me.bSupprimer)
        Me.Controls.Add(Me.bAjouter)
        Me.Controls.Add(Me.lbCnx)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCnx"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Paramétrage des connexions"
        Me.tlpChamps.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbCnx As System.Windows.Forms.ListBox
    Friend WithEvents bAjouter As System.Windows.Forms.Button
    Friend WithEvents bSupprimer As System.Windows.Forms.Button
    Friend WithEvents bOk As System.Windows.Forms.Button
    Friend WithEvents bAnnuler As System.Windows.Forms.Button
    Friend WithEvents tlpChamps As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lName As System.Windows.Forms.Label
    Friend WithEvents tName As System.Windows.Forms.TextBox
    Friend WithEvents lPType As System.Windows.Forms.Label
    Friend WithEvents cbPType As System.Windows.Forms.ComboBox
    Friend WithEvents lPServer As System.Windows.Forms.Label
    Friend WithEvents tPServer As System.Windows.Forms.TextBox
    Friend WithEvents lPDB As System.Windows.Forms.Label
    Friend WithEvents tPDB As System.Windows.Forms.TextBox
    Friend WithEvents lPAuthWin As System.Windows.Forms.Label
    Friend WithEvents cPAuthWin As System.Windows.Forms.CheckBox
    Friend WithEvents lPLogin As System.Windows.Forms.Label
    Friend WithEvents tPLogin As System.Windows.Forms.TextBox
    Friend WithEvents lPPass As System.Windows.Forms.Label
    Friend WithEvents tPPass As System.Windows.Forms.TextBox
    Friend WithEvents lSBOUser As System.Windows.Forms.Label
    Friend WithEvents tSBOUser As System.Windows.Forms.TextBox
    Friend WithEvents lSBOPass As System.Windows.Forms.Label
    Friend WithEvents tSBOPass As System.Windows.Forms.TextBox
    Friend WithEvents lSActivated As System.Windows.Forms.Label
    Friend WithEvents cSActivated As System.Windows.Forms.CheckBox
    Friend WithEvents lSType As System.Windows.Forms.Label
    Friend WithEvents cbSType As System.Windows.Forms.ComboBox
    Friend WithEvents lSServer As System.Windows.Forms.Label
    Friend WithEvents tSServer As System.Windows.Forms.TextBox
    Friend WithEvents lSAuthWin As System.Windows.Forms.Label
    Friend WithEvents cSAuthWin As System.Windows.Forms.CheckBox
    Friend WithEvents lSLogin As System.Windows.Forms.Label
    Friend WithEvents tSLogin As System.Windows.Forms.TextBox
    Friend WithEvents lSPass As System.Windows.Forms.Label
    Friend WithEvents tSPass As System.Windows.Forms.TextBox
End Class
