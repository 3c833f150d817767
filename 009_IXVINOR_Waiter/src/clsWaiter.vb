''' <summary>
''' Petite fenêtre "Veuillez patienter" toujours au premier plan, affichée sans bloquer le
''' traitement en cours.
''' </summary>
Public Class clsWaiter

    ''' <summary>La fenêtre d'attente, Nothing tant qu'elle n'est pas affichée ou après Close</summary>
    Public hWaitForm As Form = Nothing
    Private _Label As Label

    ''' <param name="pPosition">"CC" : centre de l'écran, "BR" : en bas à droite</param>
    Public Sub Show(ByVal pMessage As String, ByVal pPosition As String)
        If hWaitForm Is Nothing Then
            hWaitForm = New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .ControlBox = False, .ShowInTaskbar = False,
                                       .TopMost = True, .StartPosition = FormStartPosition.Manual, .Size = New Size(320, 110), .Text = "Veuillez patienter..."}
            _Label = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            hWaitForm.Controls.Add(_Label)
        End If
        Dim rArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        If pPosition = "BR" Then
            hWaitForm.Location = New Point(rArea.Right - hWaitForm.Width, rArea.Bottom - hWaitForm.Height)
        Else
            hWaitForm.Location = New Point(rArea.Left + (rArea.Width - hWaitForm.Width) \ 2, rArea.Top + (rArea.Height - hWaitForm.Height) \ 2)
        End If
        hWaitForm.Show()
        SetMessage(pMessage)
    End Sub

    Public Sub SetMessage(ByVal pMessage As String)
        _Label.Text = pMessage
        ' Le traitement en cours occupe le thread : la fenêtre est dessinée tout de suite
        Application.DoEvents()
    End Sub

    Public Sub Close()
        If hWaitForm IsNot Nothing Then
            hWaitForm.Close()
            hWaitForm.Dispose()
            hWaitForm = Nothing
        End If
    End Sub

End Class
