' Partial Windows Forms class declaring a database name constant, a public SAP Business One
' company handle, and designer-generated split containers and a collapse menu item.
Option Explicit On
Imports IXVINOR.Tools

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmPlanif
	Inherits System.Windows.Forms.Form

#Region "Attributes"
#Disable Warning IDE1006 ' Naming Style
#Enable Warning IDE1006 ' Naming Style

#Disable Warning IDE1006 ' Naming Style
	''' <summary>
	''' Public Const, so it is fixed at compile time and readable without a form instance.
	''' </summary>
	Public Const DatabaseName As String = "IXVINOR_CrystalParams"
#Enable Warning IDE1006 ' Naming Style
	Public oComp As SAPbobsCOM.Company
#End Region


#Region " Code généré par le Concepteur Windows Form "
	Private components As System.ComponentModel.IContainer
	Friend WithEvents CollapseAllToolStripMenuItem As ToolStripMenuItem
	Friend WithEvents SplitContainerForm3 As SplitContainer
	Friend WithEvents SplitContainerForm2 As SplitContainer
	Friend WithEvents SplitContainerForm1 As SplitContainer
#End Region

End Class
