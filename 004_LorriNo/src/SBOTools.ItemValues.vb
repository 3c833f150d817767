Imports SAPbouiCOM

Partial Public Class SBOTools

    ' Pendants de GetValComboBox / GetValOption pour GetValItem : le texte affiché par l'élément.
    Public Shared Function GetValStaticText(ByVal pFormUID As String, ByVal pItemUID As String) As String
        ' The item's Specific object is cast to its control type; a missing form or item, or a
        ' cast to the wrong type, lands in the Catch.
        Try
            Return DirectCast(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.StaticText).Caption
        Catch ex As Exception
            ' The error is shown on the status bar, where StatusBarSetText may also log it, and an
            ' empty string is returned instead of raising.
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    Public Shared Function GetValEditText(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            ' Value is the text held by the edit box, returned without numeric or date conversion.
            Return DirectCast(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.EditText).Value
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    Public Shared Function GetValButton(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            ' For a button, the caption text serves as its value.
            Return DirectCast(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.Button).Caption
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Valeur de la case à cocher : ValOn si cochée, ValOff sinon.
    ''' </summary>
    Public Shared Function GetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            Dim cb As SAPbouiCOM.CheckBox = DirectCast(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.CheckBox)
            ' The result is the box's ValOn or ValOff text rather than a Boolean, so callers
            ' compare it with those strings.
            If cb.Checked Then Return cb.ValOn
            Return cb.ValOff
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

End Class
