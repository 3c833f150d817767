''' <summary>
''' Boîte de message à un, deux ou trois boutons libellés librement ; ShowMsg rend le numéro (1 à 3)
''' du bouton cliqué.
''' </summary>
Public Class frmMessageBoxOO
    Inherits Form

    ''' <summary>Icône de la boîte ; les noms de même valeur sont d'autres écritures du même type.</summary>
    Public Enum en_TypeMsg
        Info = 0
        exINFORMATION = Info
        Question = 1
        exQUESTION = Question
        Warning = 2
        alerte = Warning
    End Enum

    Private Result As Integer

    ''' <param name="pDefaultButton">Numéro du bouton par défaut (touche Entrée).</param>
    ''' <param name="pButton2">Nothing ou "" : pas de deuxième bouton (de même pour pButton3).</param>
    ''' <param name="pTitle">Nothing : le nom de l'application.</param>
    Public Shared Function ShowMsg(ByVal pMessage As String, ByVal pDefaultButton As Integer, ByVal pButton1 As String, ByVal pButton2 As String, ByVal pButton3 As String, ByVal pTitle As String, ByVal pType As en_TypeMsg) As Integer
        Using frm As New frmMessageBoxOO
            frm.Text = If(pTitle, Application.ProductName)
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.MinimizeBox = False : frm.MaximizeBox = False : frm.ControlBox = False
            Dim icone As Icon = Choose(pType + 1, SystemIcons.Information, SystemIcons.Question, SystemIcons.Warning)
            frm.Controls.Add(New PictureBox With {.Image = icone.ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
            ' Le texte passe à la ligne au-delà de 520 points de large.
            Dim lbl As New Label With {.Text = pMessage, .Location = New Point(56, 12)}
            lbl.Size = TextRenderer.MeasureText(pMessage, lbl.Font, New Size(520, 0), TextFormatFlags.WordBreak) + New Size(4, 4)
            frm.Controls.Add(lbl)
            Dim libelles As String() = {pButton1, pButton2, pButton3}
            Dim nb As Integer = libelles.Count(Function(s) s <> "")
            Dim top As Integer = Math.Max(56, lbl.Height + 24)
            frm.ClientSize = New Size(Math.Max(nb * 90 + 24, lbl.Width + 70), top + 36)
            For i As Integer = 0 To 2
                If libelles(i) <> "" Then
                    Dim num As Integer = i + 1
                    Dim b As New Button With {.Text = libelles(i), .DialogResult = DialogResult.OK, .Size = New Size(80, 25), .Location = New Point(frm.ClientSize.Width - (nb - i) * 90, top)}
                    AddHandler b.Click, Sub() frm.Result = num
                    frm.Controls.Add(b)
                    If num = pDefaultButton Then frm.AcceptButton = b
                End If
            Next
            frm.ShowDialog()
            Return frm.Result
        End Using
    End Function
End Class
