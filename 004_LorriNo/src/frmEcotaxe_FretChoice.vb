''' <summary>
''' Lets the user pick the freight expense that stands for the ecotaxe whose name is passed in; the
''' constructor replaces the "@[Ecotaxe]" placeholder with it in the title and label. The combo box
''' lists OEXD expenses whose U_OPT1_EcoTypeCalc is not '-', and a dictionary maps each name to its
''' code. The list is reloaded on load and on every drop-down, so a later drop-down shows any
''' changes, and the form closes at once if no expense matches. Validate stores the chosen code in
''' ExpnsCode, which stays 0 when nothing is selected. The other button activates menu item "1560"
''' through SBOTools.SBOapp.
''' </summary>
Public Class frmEcotaxe_FretChoice
    Private dicFret As New Dictionary(Of String, Integer)
    Public ExpnsCode As Integer = 0

    Public Sub New(ByVal pFretName As String)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.Text = ReplaceAlias(Me.Text, pFretName)
        Label1.Text = ReplaceAlias(Label1.Text, pFretName)
    End Sub

    Private Function ReplaceAlias(ByVal pTextWithAlias As String, Optional ByVal pEcotaxe As String = "") As String
        Return pTextWithAlias.Replace("@[Ecotaxe]", pEcotaxe)
    End Function

    Private Sub frmEcotaxe_FretChoice_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadFretsSAPInCB()
    End Sub

    Private Sub LoadFretsSAPInCB()
        ComboBox1.Items.Clear()
        dicFret.Clear()

        Dim dt As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable("SELECT ""ExpnsCode"", ""ExpnsName"" FROM OEXD WHERE ""U_OPT1_EcoTypeCalc"" <> '-' ORDER BY ""ExpnsName""", SBOTools.ADO.ADOcnSBO, "")
        For Each row As DataRow In dt.Rows
            dicFret.Add(row.Item("ExpnsName"), row.Item("ExpnsCode"))
            ComboBox1.Items.Add(row.Item("ExpnsName"))
        Next

        If ComboBox1.Items.Count < 1 Then Me.Close()
    End Sub

    Private Sub bValid_Click(sender As Object, e As EventArgs) Handles bValid.Click
        If ComboBox1.SelectedItem IsNot Nothing Then ExpnsCode = dicFret.Item(ComboBox1.SelectedItem)

        Me.Close()
    End Sub

    Private Sub bOpenFretSAP_Click(sender As Object, e As EventArgs) Handles bOpenFretSAP.Click
        SBOTools.SBOapp.ActivateMenuItem("1560")
    End Sub

    Private Sub ComboBox1_DropDown(sender As Object, e As EventArgs) Handles ComboBox1.DropDown
        LoadFretsSAPInCB()
    End Sub
End Class
