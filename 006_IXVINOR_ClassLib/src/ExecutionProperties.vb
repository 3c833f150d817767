''' <summary>
''' Périodicité d'une exécution et règle qui dit si elle est due maintenant (isExecutable).
''' Cyclique : toutes les FreqScan secondes / minutes / heures depuis LastExecution.
''' Planifiée : à l'heure PlanifTime, une fois (le jour ExecPlanifDay), chaque jour, chaque semaine
''' (le jour nommé ExecPlanifDay, "Lundi".."Dimanche") ou chaque mois (le jour numéro ExecPlanifDay).
''' </summary>
Public Class ExecutionProperties

    Public Enum Exec_Type
        Cyclic
        Planified
    End Enum

    Public Enum Interval_Type
        Seconds
        Minutes
        Hours
    End Enum

    Public Enum Planif_Type
        OneShot
        Day
        Week
        Month
    End Enum

    Private Shared ReadOnly JoursSemaine As String() = {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}

    Public ExecutionType As Exec_Type
    Public ExecIntervalType As Interval_Type
    Public FreqScan As Integer
    Public ExecPlanifType As Planif_Type
    ''' <summary>OneShot : la date ; Week : le nom du jour ; Month : le numéro du jour.</summary>
    Public ExecPlanifDay As String
    ''' <summary>Heure de lancement, ex. "14:30".</summary>
    Public PlanifTime As String
    ''' <summary>Dernière exécution ; Nothing si jamais exécutée.</summary>
    Public LastExecution As Date

    ''' <summary>
    ''' Cyclique : due quand l'intervalle est écoulé depuis LastExecution (ou jamais exécutée).
    ''' Planifiée : due quand le jour prévu est aujourd'hui (OneShot : sa date est passée ou
    ''' aujourd'hui), que son heure est passée et qu'elle n'a pas été exécutée depuis cette heure.
    ''' </summary>
    Public Function isExecutable() As Boolean
        If ExecutionType = Exec_Type.Cyclic Then
            Select Case ExecIntervalType
                Case Interval_Type.Hours : Return Now >= LastExecution.AddHours(FreqScan)
                Case Interval_Type.Minutes : Return Now >= LastExecution.AddMinutes(FreqScan)
                Case Else : Return Now >= LastExecution.AddSeconds(FreqScan)
            End Select
        End If

        Dim dueDay As Date = Today
        Select Case ExecPlanifType
            Case Planif_Type.OneShot
                dueDay = CDate(ExecPlanifDay).Date
            Case Planif_Type.Week
                If ExecPlanifDay <> JoursSemaine(Today.DayOfWeek) Then Return False
            Case Planif_Type.Month
                If CInt(ExecPlanifDay) <> Today.Day Then Return False
        End Select
        Dim dueTime As Date = dueDay.Add(CDate(PlanifTime).TimeOfDay)
        Return Now >= dueTime AndAlso LastExecution < dueTime
    End Function
End Class
