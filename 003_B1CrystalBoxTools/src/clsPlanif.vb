' Stores, reloads, deletes and runs one scheduling entry kept in the Planifications table,
' together with its list of exports in the Sequences table. An instance is built from a code, an
' ADO connection and an execution mode. Save inserts when the code is empty and updates otherwise,
' and Load fills the public fields and Seq from the database. Execute relies on those loaded
' fields: it marks the row as running, turns the fields into an ExecutionProperties check, then
' runs each export of Seq or else every report file of the task. It then clears the running mark
' and records the last run.
Option Explicit On

Imports ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports enLogDetail = IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail

''' <summary>
''' ExecMode 1 means a cyclic run driven by Value1 and UnitValue1. Any other value means a planified
''' run driven by EachMode, Value2, the day flags and Hour2, and both save paths write NULL into the
''' columns of whichever mode is not in use.
''' </summary>
Public Class clsPlanif

    ''' <summary>
    ''' An empty value marks a schedule not yet stored, and Save, Remove, Load and Execute all
    ''' branch on it. InsertionPlannif never assigns it, because its local variable of the same name
    ''' shadows this field.
    ''' </summary>
    Dim Code As String
    Public TaskCode As String
    Public ExecMode As Integer
    ''' <summary>
    ''' Interval count for cyclic mode. With Value1 = 15 and UnitValue1 = "Minutes", Execute sets
    ''' FreqScan to 15 with a minute interval.
    ''' </summary>
    Public Value1 As Integer
    ''' <summary>
    ''' Execute recognises only "Minutes" and "Heures"; any other text, including empty, falls back
    ''' to seconds.
    ''' </summary>
    Public UnitValue1 As String
    Public EachMode As enPlanifEachMode
    ''' <summary>
    ''' Holds a "dd/MM/yyyy" date for OneShot and a day-of-month number for Month; Day and Week
    ''' modes store NULL.
    ''' </summary>
    Public Value2 As String
    Public Monday As Boolean
    Public Tuesday As Boolean
    Public Wednesday As Boolean
    Public Thursday As Boolean
    Public Friday As Boolean
    Public Saturday As Boolean
    Public Sunday As Boolean
    ''' <summary>
    ''' Only the time of day matters. Both save paths write it as "HH:mm", and Load rebuilds it from
    ''' hour and minute, so seconds are lost.
    ''' </summary>
    Public Hour2 As Date
    Public LastExecution As Date
    Public DateRunnigExecution As Date
    ''' <summary>
    ''' Rows must expose "Export" and "Delais" columns. Every use also requires more than two
    ''' columns, which matches the three-column result that Load produces.
    ''' </summary>
    Public Seq As DataTable

    ''' <summary>
    ''' These numbers are what gets written to and read back from the EachMode column, so changing
    ''' them would misread stored rows.
    ''' </summary>
    Public Enum enPlanifEachMode
        Day = 1
        OneShot = 0
        Week = 2
        Month = 3
    End Enum

    Private cnADO As Connection
    Private ExecutionMode As enExecMode

#Region "CRUD"
    ''' <summary>
    ''' ExecutionMode is passed on to every export and file run, and Execute uses it to decide
    ''' whether an export failure stops the run.
    ''' </summary>
    Public Sub New(ByVal pCode As String, ByRef pCn As Connection, ByVal pExecutionMode As enExecMode)
        Code = pCode
        cnADO = pCn
        ExecutionMode = pExecutionMode
    End Sub

    ''' <summary>
    ''' Errors are rewrapped with a prefix, giving messages such as "SavePlanification :
    ''' insertionPlannif : ...".
    ''' </summary>
    Public Function Save() As Integer
        Try
            If Code = "" Then
                Return InsertionPlannif()
            Else
                Return MajPlannif()
            End If
        Catch ex As Exception
            Throw New Exception("SavePlanification : " & ex.Message)
        End Try
    End Function

    Private Function InsertionPlannif() As Integer

        Try
            Dim oRecordSet As Recordset
            oRecordSet = New Recordset
            ' A row is written only for cyclic mode with Value1 of at least 0, or for planified
            ' mode with Hour2 not equal to the default Date. In every other case nothing is
            ' inserted and the function returns 0.
            If (ExecMode = 1 And Value1 > -1) Or (ExecMode = 2 And Hour2 <> Nothing) Then
                'Entête
                Dim sql As String = "INSERT INTO ""Planifications""(""TaskCode"", ""ExecMode"", ""Value1"", ""UnitValue1"", ""EachMode"", ""Value2"", ""Monday"", ""Tuesday"", ""Wednesday"", ""Thursday"", ""Friday"", ""Saturday"", ""Sunday"", ""Hour2"") "
                sql &= "VALUES(" & SqlNumber(TaskCode) & ", '"
                sql &= ExecMode.ToString & "', "
                ' Cyclic rows get Value1 and the cleaned unit text; planified rows get NULL in
                ' both columns.
                sql &= IIf(ExecMode = 1, Value1.ToString, "NULL") & ", " & IIf(ExecMode = 1, "'" & StrClean(UnitValue1, False) & "'", "NULL") & ", "

                If ExecMode = 1 Then
                    ' The ten NULLs fill EachMode, Value2, the seven day columns and Hour2, in the
                    ' column order listed in the INSERT.
                    sql &= "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL)"
                Else
                    ' Every case below appends eight values: Value2 followed by the seven day
                    ' columns. Hour2 is then appended as the last value.
                    sql &= "'" & CInt(EachMode).ToString & "', "
                    Select Case EachMode
                        Case enPlanifEachMode.OneShot
                            sql &= "'" & Replace(Value2, "'", "''") & "', NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                        Case enPlanifEachMode.Day
                            sql &= "NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                        Case enPlanifEachMode.Week
                            ' Week mode stores each day flag as 1 or 0, so a Monday-and-Friday
                            ' schedule writes NULL, 1, 0, 0, 0, 1, 0, 0.
                            sql &= "NULL, " & IIf(Monday, "1", "0") & ", " & IIf(Tuesday, "1", "0") & ", " & IIf(Wednesday, "1", "0") & ", " & IIf(Thursday, "1", "0") & ", " & IIf(Friday, "1", "0") & ", " & IIf(Saturday, "1", "0") & ", " & IIf(Sunday, "1", "0") & ", "
                        Case enPlanifEachMode.Month
                            sql &= "'" & Replace(Value2, "'", "''") & "', NULL, NULL, NULL, NULL, NULL, NULL, NULL, "
                    End Select
                    sql &= "'" & Hour2.ToString("HH:mm") & "')"
                End If

                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                Dim Code As Integer
                ' Takes the highest Code for this task as the new row's code. This holds only if
                ' codes grow with each insert and no other insert for the same task runs in
                ' between.
                sql = "SELECT MAX(""Code"") AS ""MaxCode"" FROM ""Planifications"" WHERE ""TaskCode"" = " & SqlNumber(TaskCode)
                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                Code = oRecordSet.Fields("MaxCode").Value
                oRecordSet.Close()

                'Séquences
                If Not Seq Is Nothing AndAlso Seq.Rows.Count > 0 AndAlso Seq.Columns.Count > 2 Then
                    ' Each row becomes one Sequences record linked to the new code, with the
                    ' Delais column stored as Delays.
                    For i As Integer = 0 To Seq.Rows.Count - 1
                        sql = "INSERT INTO ""Sequences""(""PlanifCode"", ""CRExportCode"", ""Delays"") "
                        sql &= "VALUES(" & Code.ToString & ", " & SqlNumber(Seq.Rows(i).Item("Export")) & ", " & SqlNumber(Seq.Rows(i).Item("Delais")) & ")"
                        oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                    Next
                End If
                ' Returns the new code, but the Code field of this instance stays empty, so a
                ' second Save on the same object inserts again.
                Return Code
            End If
        Catch ex As Exception
            Throw New Exception("insertionPlannif : " & ex.Message)
        End Try
    End Function

    Private Function MajPlannif() As Integer
        Try
            Dim oRecordSet As Recordset
            oRecordSet = New Recordset

            'Entête
            Dim sql
            ' Built the same way as the insert: the unused mode's columns are set to NULL so that
            ' a row switched between modes keeps no stale values.
            sql = "UPDATE ""Planifications"" SET ""ExecMode"" = " & ExecMode.ToString & ", "
            sql &= "" & """Value1"" = " & IIf(ExecMode = 1, Value1.ToString, "NULL") & ", ""UnitValue1"" = " & IIf(ExecMode = 1, "'" & Replace(UnitValue1, "'", "''") & "'", "NULL") & ", "
            If ExecMode = 1 Then
                sql &= """EachMode"" = NULL, ""Value2"" = NULL, ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, ""Hour2"" = NULL"
            Else
                sql &= """EachMode"" = " & CInt(EachMode).ToString & ", "
                Select Case EachMode
                    Case enPlanifEachMode.OneShot
                        sql &= """Value2"" = '" & Replace(Value2, "'", "''") & "', ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                    Case enPlanifEachMode.Day
                        sql &= """Value2"" = NULL, ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                    Case enPlanifEachMode.Week
                        sql &= """Value2"" = NULL, ""Monday"" = " & IIf(Monday, "1", "0") & ", ""Tuesday"" = " & IIf(Tuesday, "1", "0") & ", """ & "Wednesday"" = " & IIf(Wednesday, "1", "0") & ", ""Thursday"" = " & IIf(Thursday, "1", "0") & ", ""Friday"" = " & IIf(Friday, "1", "0") & ", ""Saturday"" = " & IIf(Saturday, "1", "0") & ", ""Sunday"" = " & IIf(Sunday, "1", "0") & ", "
                    Case enPlanifEachMode.Month
                        sql &= """Value2"" = '" & Replace(Value2, "'", "''") & "', ""Monday"" = NULL, ""Tuesday"" = NULL, ""Wednesday"" = NULL, ""Thursday"" = NULL, ""Friday"" = NULL, ""Saturday"" = NULL, ""Sunday"" = NULL, "
                End Select
                sql &= """Hour2"" = '" & Hour2.ToString("HH:mm") & "'"
            End If

            ' Code is a string; SqlNumber turns "12" into 12 here, and an empty or non-numeric
            ' code throws before the update runs.
            sql &= " WHERE ""Code"" = " & SqlNumber(Code)

            oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

            'Séquences
            sql = "DELETE FROM ""Sequences"" WHERE ""PlanifCode"" = " & SqlNumber(Code)
            ' The sequence list is replaced wholesale. Existing rows are deleted first, so an
            ' empty or Nothing Seq leaves the schedule with no exports.
            oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            If Not Seq Is Nothing AndAlso Seq.Rows.Count > 0 AndAlso Seq.Columns.Count > 2 Then
                For i As Integer = 0 To Seq.Rows.Count - 1
                    sql = "INSERT INTO ""Sequences""(""PlanifCode"", ""CRExportCode"", ""Delays"") "
                    sql &= "VALUES(" & SqlNumber(Code) & ", " & SqlNumber(Seq.Rows(i).Item("Export")) & ", " & SqlNumber(Seq.Rows(i).Item("Delais")) & ")"
                    oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                Next
            End If
            oRecordSet = Nothing
            ' Code is implicitly converted from string to Integer for the return value.
            Return Code
        Catch ex As Exception
            Throw New Exception("majPlannif : " & ex.Message)
        End Try
    End Function

    Public Sub Remove()
        Dim oRecordSet As New Recordset
        Try
            ' Only the Planifications row is deleted; Sequences rows for this code are not touched
            ' by this method.
            If Code <> "" Then
                Dim sql As String
                sql = "DELETE FROM ""Planifications"" WHERE ""Code"" = " & SqlNumber(Code)
                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            Else
                Throw New Exception("Le code de la planification est vide !")
            End If
        Catch ex As Exception
            Throw New Exception("RemovePlanification : " & ex.Message)
        End Try
    End Sub

    Public Sub Load()
        Dim oRecordSet As New Recordset
        Try
            If Code <> "" Then
                Dim sql As String
                ' This default query uses DATEPART. When IsHanaParamsCon is set it is swapped for
                ' the quoted-identifier form with HOUR and MINUTE.
                sql = "SELECT *, DATEPART(HH, Hour2) AS 'Hour2Hours', DATEPART(MI, Hour2) AS 'Hour2Minutes' FROM Planifications WHERE Code = " & SqlNumber(Code)
                If IsHanaParamsCon Then
                    sql = "SELECT *, HOUR(""Hour2"") AS ""Hour2Hours"", MINUTE(""Hour2"") AS ""Hour2Minutes"" FROM ""Planifications"" WHERE ""Code"" = " & SqlNumber(Code)
                End If

                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                If oRecordSet.EOF Then
                    oRecordSet.Close()
                    Throw New Exception("La planification n'existe pas dans la base de données !")
                Else

                    TaskCode = oRecordSet.Fields("TaskCode").Value.ToString
                    ExecMode = oRecordSet.Fields("ExecMode").Value

                    ' Only the fields of the stored mode are assigned. The other mode's fields,
                    ' and the day flags in Day or OneShot mode, keep whatever the instance already
                    ' held.
                    If ExecMode = 1 Then
                        Value1 = oRecordSet.Fields("Value1").Value
                        UnitValue1 = oRecordSet.Fields("UnitValue1").Value.ToString
                    Else
                        EachMode = oRecordSet.Fields("EachMode").Value
                        Select Case EachMode
                            Case enPlanifEachMode.OneShot
                                Value2 = oRecordSet.Fields("Value2").Value.ToString
                            Case enPlanifEachMode.Week
                                Monday = oRecordSet.Fields("Monday").Value
                                Tuesday = oRecordSet.Fields("Tuesday").Value
                                Wednesday = oRecordSet.Fields("Wednesday").Value
                                Thursday = oRecordSet.Fields("Thursday").Value
                                Friday = oRecordSet.Fields("Friday").Value
                                Saturday = oRecordSet.Fields("Saturday").Value
                                Sunday = oRecordSet.Fields("Sunday").Value
                            Case enPlanifEachMode.Month
                                Value2 = oRecordSet.Fields("Value2").Value.ToString
                        End Select

                        Dim strHour2 As String
                        ' Hour and minute are zero-padded and joined. For example, 9 and 5 give
                        ' "09:05", which converts to a Date whose date part is the default.
                        strHour2 = oRecordSet.Fields("Hour2Hours").Value.ToString
                        Dim HHmmHour2 = IIf(strHour2.Length = 1, "0" & strHour2, strHour2)
                        strHour2 = oRecordSet.Fields("Hour2Minutes").Value.ToString
                        HHmmHour2 &= ":" & IIf(strHour2.Length = 1, "0" & strHour2, strHour2)
                        Hour2 = HHmmHour2
                    End If

                    ' A NULL date column becomes the default Date rather than raising a cast
                    ' error.
                    If Not oRecordSet.Fields("LastExecution").Value.Equals(DBNull.Value) Then
                        LastExecution = oRecordSet.Fields("LastExecution").Value
                    Else
                        LastExecution = Nothing
                    End If

                    If Not oRecordSet.Fields("DateRunningExecution").Value.Equals(DBNull.Value) Then
                        DateRunnigExecution = oRecordSet.Fields("DateRunningExecution").Value
                    Else
                        DateRunnigExecution = Nothing
                    End If

                    oRecordSet.Close()


                    'Séquences
                    sql = "SELECT e.""CRFileCode"" AS ""Fichier"", e.""Code"" AS ""Export"", s.""Delays"" AS ""Delais""	FROM ""Sequences"" s INNER JOIN ""CRExports"" e ON e.""Code"" = s.""CRExportCode"" WHERE s.""PlanifCode"" = " & SqlNumber(Code)
                    ' The query is opened only to test for rows. When any exist, the same query is
                    ' run again into a DataTable; otherwise Seq keeps its previous value, which is
                    ' Nothing on a fresh instance.
                    oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                    If Not oRecordSet.EOF Then
                        Seq = ADOTools.QueryToDataTable(sql, cnADO, "")
                    End If
                    oRecordSet.Close()

                End If
            End If
        Catch ex As Exception
            Throw New Exception("LoadPlanification n°" & Code & " : " & ex.Message)
        End Try
    End Sub

    Public Sub Execute()
        Dim LogTitle As String = "ExecutePlanif(" & Code & ") "
        Dim oRecordSet As New Recordset
        Try
            ' The order matters here. The running mark is written before any work starts, and
            ' every exit path, including the Catch block, sets DateRunningExecution back to NULL.
            If Code <> "" Then
                AddLog(LogTitle, "Mise à jour de la date de début du lancement", enLogDetail.Debug)
                DateRunnigExecution = Now()
                Dim sql As String
                sql = "UPDATE ""Planifications"" SET ""DateRunningExecution"" = current_timestamp WHERE ""Code"" = " & SqlNumber(Code)
                AddLogForQuery(LogTitle, sql, "IXVINOR_CrystalParams")
                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                AddLog(LogTitle, "Récupération de l'ExecutionProperties", enLogDetail.Debug)
                Dim EP As New ExecutionProperties
                EP.LastExecution = LastExecution

                ' Maps the stored fields onto ExecutionProperties, whose isExecutable call then
                ' decides whether this run happens now.
                If ExecMode = 1 Then
                    EP.ExecutionType = ExecutionProperties.Exec_Type.Cyclic
                    Select Case UnitValue1
                        Case "Minutes"
                            EP.ExecIntervalType = ExecutionProperties.Interval_Type.Minutes
                        Case "Heures"
                            EP.ExecIntervalType = ExecutionProperties.Interval_Type.Hours
                        Case Else
                            EP.ExecIntervalType = ExecutionProperties.Interval_Type.Seconds
                    End Select
                    EP.FreqScan = Value1

                Else
                    EP.ExecutionType = ExecutionProperties.Exec_Type.Planified

                    Select Case EachMode
                        Case enPlanifEachMode.OneShot
                            EP.ExecPlanifType = ExecutionProperties.Planif_Type.OneShot

                            ' Value2 is the date as the scheduler writes it, e.g. "05/03/2025" for
                            ' 5 March.
                            EP.ExecPlanifDay = Date.ParseExact(Value2, "dd/MM/yyyy", Nothing)
                        Case enPlanifEachMode.Day
                            EP.ExecPlanifType = ExecutionProperties.Planif_Type.Day
                        Case enPlanifEachMode.Week
                            EP.ExecPlanifType = ExecutionProperties.Planif_Type.Week

                            ' DayOfWeek counts Sunday as 0. When today is flagged, today's French
                            ' name is passed; otherwise another name is passed: "Dimanche" on
                            ' weekdays and "Lundi" on Sunday. For example, on a Wednesday with
                            ' Wednesday false, "Dimanche" is passed.
                            Select Case Now.DayOfWeek
                                Case 1
                                    EP.ExecPlanifDay = IIf(Monday, "Lundi", "Dimanche")
                                Case 2
                                    EP.ExecPlanifDay = IIf(Tuesday, "Mardi", "Dimanche")
                                Case 3
                                    EP.ExecPlanifDay = IIf(Wednesday, "Mercredi", "Dimanche")
                                Case 4
                                    EP.ExecPlanifDay = IIf(Thursday, "Jeudi", "Dimanche")
                                Case 5
                                    EP.ExecPlanifDay = IIf(Friday, "Vendredi", "Dimanche")
                                Case 6
                                    EP.ExecPlanifDay = IIf(Saturday, "Samedi", "Dimanche")
                                Case 0
                                    EP.ExecPlanifDay = IIf(Sunday, "Dimanche", "Lundi")
                            End Select
                        Case enPlanifEachMode.Month
                            EP.ExecPlanifType = ExecutionProperties.Planif_Type.Month

                            ' The stored day is normalised through CInt, so "05" becomes "5". A
                            ' non-numeric Value2 throws and ends in the Catch block.
                            EP.ExecPlanifDay = CInt(Value2).ToString
                    End Select
                    ' Formatted with the current culture's short time pattern.
                    EP.PlanifTime = Hour2.ToShortTimeString
                End If

                If EP.isExecutable Then
                    AddLog(LogTitle, "Planification exécutable", enLogDetail.Info)
                    If Seq Is Nothing = False Then
                        ' A usable sequence takes precedence. Task files run only when Seq is
                        ' Nothing, has no rows or has too few columns.
                        If Seq.Rows.Count > 0 And Seq.Columns.Count > 2 Then
                            AddLog(LogTitle, "Avec une séquence d'exports", enLogDetail.Debug)
                            Dim oExp As clsExport = Nothing
                            ' Exports run one after another in the row order of Seq, each loaded
                            ' fresh by its code before it executes.
                            For i As Integer = 0 To Seq.Rows.Count - 1
                                Dim execCode As String = Seq.Rows(i).Item("Export").ToString
                                AddLog(LogTitle, "Récupération de l'export n°" & execCode, enLogDetail.Debug)
                                oExp = New clsExport(execCode, cnADO, ExecutionMode)
                                oExp.Load()

                                Try
                                    AddLog(LogTitle, "Exécution de l'export n°" & execCode & " (" & oExp.Name & ")", enLogDetail.Bavard)
                                    oExp.Execute()
                                Catch ex As Exception
                                    AddLog(LogTitle, "Erreur lors de l'exécution de l'export n°" & execCode & " (" & oExp.Name & ") : " & ex.Message & ex.StackTrace, enLogDetail.Error_)
                                    ' In manual mode the first failing export ends the run through
                                    ' the outer Catch block. In other modes the error is only
                                    ' logged and the loop moves on to the next export.
                                    If ExecutionMode = enExecMode.Manual Then ' Si c'est manuel, on remonte l'erreur à SAP pour qu'elle soit affichée
                                        Throw New Exception(ex.Message)
                                    End If
                                End Try
                            Next
                        Else
                            ExecuteFiles()
                        End If
                    Else
                        ExecuteFiles()
                    End If

                    ' LastExecution is written only after a run that passed isExecutable. A
                    ' skipped check clears only the running mark.
                    EP.LastExecution = Now
                    sql = "UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL, ""LastExecution"" = '" & Date2SQL(EP.LastExecution, False, True) & "' WHERE ""Code"" = " & SqlNumber(Code)
                    AddLogForQuery(LogTitle, sql, "IXVINOR_CrystalParams")
                Else
                    sql = "UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL WHERE ""Code"" = " & SqlNumber(Code)
                    AddLogForQuery(LogTitle, sql, "IXVINOR_CrystalParams")
                End If
                ' This single call runs whichever UPDATE one of the two branches above prepared.
                oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            Else
                Throw New Exception("Vous ne pouvez pas exécuter cette planification car elle n'est pas enregistré dans la base de données.")
                'Si la planif n'est pas sauvegardée, on l'exécute pas
            End If
            ' Releases the COM recordset as soon as the work is done rather than leaving it to
            ' garbage collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            oRecordSet = Nothing
        Catch ex As Exception
            AddLog(LogTitle, "Erreur de l'execution de la planificiation n°" & Code & " : " & ex.Message & ex.StackTrace, enLogDetail.Error_)
            Dim sql As String
            sql = "UPDATE ""Planifications"" SET ""DateRunningExecution"" = NULL WHERE ""Code"" = " & SqlNumber(Code)
            AddLogForQuery(LogTitle, sql, "IXVINOR_CrystalParams")
            ' The error path reuses the same recordset to clear the running mark, then rethrows
            ' with the "ExecutePlanification : " prefix.
            oRecordSet.Open(sql, cnADO, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            oRecordSet = Nothing
            Throw New Exception("ExecutePlanification : " & ex.Message)
        End Try
    End Sub

    Private Function ExecuteFiles() As Boolean
        Dim logTitle As String = "ExecutePlanif(" & Code & ")"
        AddLog(logTitle, "Exécution des fichiers", enLogDetail.Debug)
        Dim sql As String
        ' Picks every report file linked to this schedule's task. The files run in the order the
        ' query returns them.
        sql = "SELECT ""Code"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & SqlNumber(TaskCode)
        AddLogForQuery(logTitle, sql, "IXVINOR_CrystalParams")
        Dim list As DataTable = ADOTools.QueryToDataTable(cnADO, sql, "")
        Dim fileExecuted As Boolean = False
        Dim oFile As clsFileRPT = Nothing
        ' There is no per-file error handling, so a failing file stops the remaining ones and the
        ' error reaches Execute's Catch block.
        For Each row As DataRow In list.Rows
            AddLog(logTitle, "Récupération du fichier n°" & row.Item("Code").ToString, enLogDetail.Debug)
            oFile = New clsFileRPT(row.Item("Code").ToString, cnADO, ExecutionMode)
            oFile.Load()
            AddLog(logTitle, "Exécution du fichier n°" & row.Item("Code").ToString & "(" & oFile.Path & ")", enLogDetail.Bavard)
            oFile.Execute()

            fileExecuted = True
        Next
        ' Returns True when at least one file ran and False for a task with no files; Execute does
        ' not read this value.
        Return fileExecuted
    End Function

    Private Shared Function SqlNumber(ByVal value As Object) As String
        ' Parses the value as a Decimal and prints it with the invariant culture, so 3.5 always
        ' becomes "3.5". Nothing gives "0", and an empty string throws a FormatException.
        Return Convert.ToDecimal(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
#End Region
End Class
