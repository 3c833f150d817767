''' <summary>
''' Confirmation dialog whose Result stays Cancel unless the OK button sets Ok before closing;
''' callers read Result after the form closes.
''' </summary>
Public Class frmConfirmeMetaData
    Public Result As MsgBoxResult = MsgBoxResult.Cancel
    Private Sub bOK_Click(sender As System.Object, e As System.EventArgs) Handles bOK.Click
        Result = MsgBoxResult.Ok
        Me.Close()
    End Sub

    Private Sub bAnnuler_Click(sender As System.Object, e As System.EventArgs) Handles bAnnuler.Click
        Me.Close()
    End Sub
End Class
