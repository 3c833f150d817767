<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCRWViewer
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tsOutils = New System.Windows.Forms.ToolStrip()
        Me.tsbImprimer = New System.Windows.Forms.ToolStripButton()
        Me.crViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer()
        Me.tsOutils.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsOutils
        '
        Me.tsOutils.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbImprimer})
        Me.tsOutils.Location = New System.Drawing.Point(0, 0)
        Me.tsOutils.Name = "tsOutils"
        Me.tsOutils.Size = New System.Drawing.Size(800, 25)
        Me.tsOutils.TabIndex = 0
        '
        'tsbImprimer
        '
        Me.tsbImprimer.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbImprimer.Name = "tsbImprimer"
        Me.tsbImprimer.Size = New System.Drawing.Size(60, 22)
        Me.tsbImprimer.Text = "Imprimer..."
        '
        'crViewer
        '
        Me.crViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.crViewer.Location = New System.Drawing.Point(0, 25)
        Me.crViewer.Name = "crViewer"
        Me.crViewer.Size = New System.Drawing.Size(800, 575)
        Me.crViewer.TabIndex = 1
        '
        'frmCRWViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.crViewer)
        Me.Controls.Add(Me.tsOutils)
        Me.Name = "frmCRWViewer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aperçu"
        Me.tsOutils.ResumeLayout(False)
        Me.tsOutils.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsOutils As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbImprimer As System.Windows.Forms.ToolStripButton
    Friend WithEvents crViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer
End Class
