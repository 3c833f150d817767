''' <summary>
''' Asks the user how ecotaxe should be managed for the database named in the window title. The
''' combo box is filled with the names of en_EcotaxeManagement on its first drop-down only. OK
''' parses the chosen name back into that enum and exposes it through ReturnValue, which the caller
''' reads after the form closes. Closing without a selection leaves ReturnValue at None.
''' </summary>
Public Class frmEcotaxePromptManagement
#Region "Properties"
    Private _ReturnValue As clsEcotaxe.en_EcotaxeManagement = clsEcotaxe.en_EcotaxeManagement.None
    Public ReadOnly Property ReturnValue As clsEcotaxe.en_EcotaxeManagement
        Get
            Return _ReturnValue
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal pDBName As String)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.Text = Me.Text + " pour la base " + pDBName
    End Sub
#End Region

#Region "Methods"
    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        If cb_EcotaxeManagement.SelectedItem IsNot Nothing Then
            _ReturnValue = System.Enum.Parse(GetType(clsEcotaxe.en_EcotaxeManagement), cb_EcotaxeManagement.SelectedItem)
        End If

        Me.Close()
    End Sub

    Private Sub cb_EcotaxeManagement_DropDown(sender As Object, e As EventArgs) Handles cb_EcotaxeManagement.DropDown
        If Me.cb_EcotaxeManagement.Items.Count = 0 Then
            For Each value As String In System.Enum.GetNames(GetType(clsEcotaxe.en_EcotaxeManagement))
                Me.cb_EcotaxeManagement.Items.Add(value)
            Next
        End If
    End Sub
#End Region
End Class
