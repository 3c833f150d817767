<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSearch
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSearch))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.BClear = New System.Windows.Forms.Button()
        Me.TBLog = New System.Windows.Forms.TextBox()
        Me.LLog = New System.Windows.Forms.Label()
        Me.LSearch = New System.Windows.Forms.Label()
        Me.BClose = New System.Windows.Forms.Button()
        Me.BSearch = New System.Windows.Forms.Button()
        Me.TBSearch = New System.Windows.Forms.TextBox()
        Me.DGVSearch = New System.Windows.Forms.DataGridView()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LNbLigne = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.DGVSearch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.DGVSearch, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(884, 361)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.LNbLigne)
        Me.Panel1.Controls.Add(Me.BClear)
        Me.Panel1.Controls.Add(Me.TBLog)
        Me.Panel1.Controls.Add(Me.LLog)
        Me.Panel1.Controls.Add(Me.LSearch)
        Me.Panel1.Controls.Add(Me.BClose)
        Me.Panel1.Controls.Add(Me.BSearch)
        Me.Panel1.Controls.Add(Me.TBSearch)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(878, 23)
        Me.Panel1.TabIndex = 1
        '
        'BClear
        '
        Me.BClear.Location = New System.Drawing.Point(558, 0)
        Me.BClear.Name = "BClear"
        Me.BClear.Size = New System.Drawing.Size(75, 23)
        Me.BClear.TabIndex = 6
        Me.BClear.Text = "Effacer"
        Me.BClear.UseVisualStyleBackColor = True
        '
        'TBLog
        '
        Me.TBLog.Location = New System.Drawing.Point(321, 1)
        Me.TBLog.MaxLength = 100
        Me.TBLog.Name = "TBLog"
        Me.TBLog.Size = New System.Drawing.Size(150, 20)
        Me.TBLog.TabIndex = 5
        '
        'LLog
        '
        Me.LLog.AutoSize = True
        Me.LLog.Location = New System.Drawing.Point(250, 5)
        Me.LLog.Name = "LLog"
        Me.LLog.Size = New System.Drawing.Size(69, 13)
        Me.LLog.TabIndex = 4
        Me.LLog.Text = "Tous les logs"
        '
        'LSearch
        '
        Me.LSearch.AutoSize = True
        Me.LSearch.Location = New System.Drawing.Point(3, 5)
        Me.LSearch.Name = "LSearch"
        Me.LSearch.Size = New System.Drawing.Size(60, 13)
        Me.LSearch.TabIndex = 3
        Me.LSearch.Text = "Recherche"
        '
        'BClose
        '
        Me.BClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BClose.Location = New System.Drawing.Point(803, 0)
        Me.BClose.Name = "BClose"
        Me.BClose.Size = New System.Drawing.Size(75, 23)
        Me.BClose.TabIndex = 2
        Me.BClose.Text = "Fermer"
        Me.BClose.UseVisualStyleBackColor = True
        '
        'BSearch
        '
        Me.BSearch.Location = New System.Drawing.Point(477, 0)
        Me.BSearch.Name = "BSearch"
        Me.BSearch.Size = New System.Drawing.Size(75, 23)
        Me.BSearch.TabIndex = 1
        Me.BSearch.Text = "Rechercher"
        Me.BSearch.UseVisualStyleBackColor = True
        '
        'TBSearch
        '
        Me.TBSearch.Location = New System.Drawing.Point(65, 2)
        Me.TBSearch.MaxLength = 100
        Me.TBSearch.Name = "TBSearch"
        Me.TBSearch.Size = New System.Drawing.Size(150, 20)
        Me.TBSearch.TabIndex = 0
        '
        'DGVSearch
        '
        Me.DGVSearch.AllowUserToAddRows = False
        Me.DGVSearch.AllowUserToDeleteRows = False
        Me.DGVSearch.AllowUserToOrderColumns = True
        Me.DGVSearch.AllowUserToResizeRows = False
        Me.DGVSearch.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGVSearch.Location = New System.Drawing.Point(3, 32)
        Me.DGVSearch.MultiSelect = False
        Me.DGVSearch.Name = "DGVSearch"
        Me.DGVSearch.ReadOnly = True
        Me.DGVSearch.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DGVSearch.Size = New System.Drawing.Size(878, 326)
        Me.DGVSearch.TabIndex = 2
        '
        'LNbLigne
        '
        Me.LNbLigne.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LNbLigne.Location = New System.Drawing.Point(697, 5)
        Me.LNbLigne.Name = "LNbLigne"
        Me.LNbLigne.Size = New System.Drawing.Size(100, 13)
        Me.LNbLigne.TabIndex = 7
        Me.LNbLigne.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(884, 361)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSearch"
        Me.Text = "Recherche"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.DGVSearch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents TBSearch As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents BSearch As Button
    Friend WithEvents BClose As Button
    Friend WithEvents DGVSearch As DataGridView
    Friend WithEvents LSearch As Label
    Friend WithEvents TBLog As TextBox
    Friend WithEvents LLog As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents BClear As Button
    Friend WithEvents LNbLigne As Label
End Class
