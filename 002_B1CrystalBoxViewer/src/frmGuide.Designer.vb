<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGuide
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
    Me.tGuide = New System.Windows.Forms.TextBox
    Me.bFermer = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'tGuide
    '
    Me.tGuide.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tGuide.BackColor = System.Drawing.SystemColors.Window
    Me.tGuide.Location = New System.Drawing.Point(12, 12)
    Me.tGuide.Multiline = True
    Me.tGuide.Name = "tGuide"
    Me.tGuide.ReadOnly = True
    Me.tGuide.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.tGuide.Size = New System.Drawing.Size(560, 400)
    Me.tGuide.TabIndex = 0
    Me.tGuide.TabStop = False
    '
    'bFermer
    '
    Me.bFermer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bFermer.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.bFermer.Location = New System.Drawing.Point(467, 422)
    Me.bFermer.Name = "bFermer"
    Me.bFermer.Size = New System.Drawing.Size(105, 29)
    Me.bFermer.TabIndex = 1
    Me.bFermer.Text = "&Fermer"
    Me.bFermer.UseVisualStyleBackColor = True
    '
    'frmGuide
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.bFermer
    Me.ClientSize = New System.Drawing.Size(584, 461)
    Me.Controls.Add(Me.bFermer)
    Me.Controls.Add(Me.tGuide)
    Me.MinimizeBox = False
    Me.Name = "frmGuide"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Guide d'utilisation"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents tGuide As System.Windows.Forms.TextBox
  Friend WithEvents bFermer As System.Windows.Forms.Button
End Class
