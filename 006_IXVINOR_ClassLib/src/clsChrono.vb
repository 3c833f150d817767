''' <summary>
''' Chronomètre. En mode tour (pLapMode), chaque lecture de ValueSeconds repart de zéro, ce qui
''' permet d'additionner des durées partielles.
''' </summary>
Public Class clsChrono
    Private ReadOnly Watch As New Stopwatch
    Private ReadOnly LapMode As Boolean

    Public Sub New(Optional ByVal pStart As Boolean = True, Optional ByVal pLapMode As Boolean = False)
        LapMode = pLapMode
        If pStart Then Start()
    End Sub

    Public Sub Start()
        Watch.Restart()
    End Sub

    ''' <summary>Secondes écoulées depuis Start (ou depuis la lecture précédente en mode tour).</summary>
    Public Function ValueSeconds() As Double
        ValueSeconds = Watch.Elapsed.TotalSeconds
        If LapMode Then Watch.Restart()
    End Function

    ''' <summary>Durée écoulée, ex. "1,234 s" ; ne remet pas le chronomètre à zéro.</summary>
    Public Overrides Function ToString() As String
        Return Format(Watch.Elapsed.TotalSeconds, "0.000") & " s"
    End Function
End Class
