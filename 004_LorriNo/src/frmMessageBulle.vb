''' <summary>
''' Shows a floating, always-on-top message window that displays a text, glides to a target position
''' and fades in or out, all driven from one timer tick. Load gives it partial transparency and a
''' rounded outline, then starts Timer1. Callers set the text with SetInfos, ask for a move with
''' BackGround_Move, and start a fade with GoUp or GoAway. These methods only set shared fields
''' (DoMove, the destination, MoveStep, GoingUp, GoingAway, iOpac) that the tick reads, so their
''' effect shows only on later ticks. A fade-out that reaches zero closes the form, and closing
''' clears AlreadyLoaded.
''' </summary>
Public Class frmMessageBulle

    Public AlreadyLoaded As Boolean = False
    Public OpaciteNominale As Integer = 230
    Private iOpac As Integer = 230
    Private Sens As Integer = 3
    Private DoMove As Boolean = False
    Private DestinationX, DestinationY As Integer
    Private MoveStep As Integer
    Private Const SpeedZone As Integer = 30
    Public Const DefaultSpeed As Integer = 3
    Public Const MaxSpeed As Integer = 20
    Private GoingAway As Boolean = False
    Private GoingUp As Boolean = False

    Sub SetOpacite(ByVal pVal As Integer)
        ' pVal is an alpha out of 255. Form.Opacity makes the window layered with it, under
        ' Windows as under Mono, which has no user32 layered-window calls.
        Me.Opacity = pVal / 255
        ' Keeping pVal in iOpac lets the fade steps in Timer1_Tick carry on from the alpha last
        ' set.
        iOpac = pVal
    End Sub

    Private Sub frmMessageBulle_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        AlreadyLoaded = False
    End Sub

    Public Sub frmMessageBulle_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The guard limits the setup to one run while the flag is set, and FormClosed clears the
        ' flag.
        If AlreadyLoaded = False Then
            Call SetOpacite(OpaciteNominale) ' transparence 
            Me.TopMost = True
            ' Rounded outline with 25 px corners, built as a path: Mono has no GDI regions.
            Dim rgn As New Drawing2D.GraphicsPath
            rgn.AddArc(0, 0, 25, 25, 180, 90) : rgn.AddArc(Me.Width - 25, 0, 25, 25, 270, 90)
            rgn.AddArc(Me.Width - 25, Me.Height - 25, 25, 25, 0, 90) : rgn.AddArc(0, Me.Height - 25, 25, 25, 90, 90)
            ' The outline follows the size at load time, so a later resize keeps the old shape.
            Me.Region = New Region(rgn)
            Timer1.Enabled = True
            AlreadyLoaded = True
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim iDx, iDy As Integer
        Dim WMoveStep, HMoveStep As Integer

        If DoMove Then
            iDx = Math.Abs(Me.Left - DestinationX)
            iDy = Math.Abs(Me.Top - DestinationY)

            WMoveStep = MoveStep
            HMoveStep = MoveStep

            ' Outside the 30 px zone the step grows with the distance. The division is floating
            ' and the result is rounded to Integer: MoveStep 3 and 150 px give 3*150/30 = 15,
            ' while 300 px would give 30 and is capped at MaxSpeed 20. Inside the zone the plain
            ' MoveStep is used.
            If iDx > SpeedZone Then WMoveStep = Math.Min(WMoveStep * (iDx / SpeedZone), MaxSpeed)
            If iDy > SpeedZone Then HMoveStep = Math.Min(HMoveStep * (iDy / SpeedZone), MaxSpeed)

            If Me.Left < DestinationX Then
                If Me.Left < DestinationX + WMoveStep Then
                    Me.Left += WMoveStep
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Left > DestinationX Then
                If Me.Left > DestinationX + WMoveStep Then
                    Me.Left -= WMoveStep
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Top < DestinationY Then
                If Me.Top < DestinationY + HMoveStep Then
                    Me.Top += HMoveStep
                Else
                    Me.Top = DestinationY
                End If
            End If

            If Me.Top > DestinationY Then
                If Me.Top > DestinationY + HMoveStep Then
                    Me.Top -= HMoveStep
                Else
                    Me.Top = DestinationY
                End If
            End If

            ' The glide ends only once both axes match the destination exactly.
            If Me.Left = DestinationX And Me.Top = DestinationY Then DoMove = False
        End If

        If GoingAway Then
            ' Each tick takes 10 off, so from 230 the window closes on the 23rd tick.
            iOpac -= 10
            If iOpac <= 0 Then
                Me.Close()
            Else
                SetOpacite(iOpac)
            End If
        End If

        If GoingUp Then
            iOpac += 10

            ' The clamp makes the fade-in stop exactly at the nominal alpha.
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If

            SetOpacite(iOpac)
        End If

    End Sub

    Sub SetInfos(ByRef pStr As String)

        Me.Infos.Text = pStr
        ' Refresh and DoEvents make the new text appear at once, even while the caller keeps the
        ' UI thread busy.
        Me.Refresh()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' This only records the target, so the call returns at once. Timer1_Tick does the moving, and
    ''' a new call replaces a target not yet reached.
    ''' </summary>
    Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = 3)

        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True

    End Sub

    Sub GoAway()

        ' GoAway and GoUp each clear the other's flag, so the two fades never run on the same
        ' tick.
        GoingUp = False
        GoingAway = True

    End Sub

    Sub GoUp()

        GoingAway = False
        GoingUp = True

    End Sub

End Class
