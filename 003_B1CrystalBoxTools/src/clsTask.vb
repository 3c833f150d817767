' Loads, saves, deletes and runs one row of the Tasks table through an ADO connection supplied by
' the caller. The Code field ties an instance to its row: when it is empty, Save inserts a new
' row, while Load, Remove and Execute need it filled and numeric. Execute works in two modes. The
' service mode first re-runs exports stuck in the error loop, then starts each planification of
' the task whose running window has expired, while the manual mode runs every report file of the
' task. Child objects get the same connection and mode, and in service mode a failure goes to the
' event log and to a support mail.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools

''' <summary>
''' Classe métier des tâches
''' </summary>
Public Class clsTask

    ''' <summary>
    ''' Primary key of the row, as text, set only by the constructor. After Save inserts a row, the
    ''' caller has to build a new instance with the returned code to address that row.
    ''' </summary>
    Public ReadOnly Code As String
    Public Name As String
    ''' <summary>
    ''' Number of seconds a planification stays counted as running after its DateRunningExecution,
    ''' as used by the running-window query in Execute. Load replaces it with the stored value, or
    ''' with 60 when that column is null.
    ''' </summary>
    Public TimeOut As Integer = 60

    'Connexion ADO passée en argument
    Private cnADO As ADODB.Connection

    ''' <summary>
    ''' Chooses the branch Execute takes and how its errors are reported, and is passed on to each
    ''' export, planification and file object that Execute creates.
    ''' </summary>
    Private ExecMode As enExecMode

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Public Sub New(ByVal pCode As String, ByRef pCn As ADODB.Connection, pExecMode As enExecMode)
        'Initialisation de variables
        Code = pCode
        ' The connection is kept but not opened here. It is reused by every query of this class
        ' and by the child objects of Execute, so it must be open before any method is called.
        cnADO = pCn
        Me.ExecMode = pExecMode
    End Sub

    ''' <summary>
    ''' Sauvegarde la tâche dans la DB
    ''' </summary>
    ''' <returns></returns>
    Public Function Save() As Integer
        Dim oRs As New ADODB.Recordset
        Dim sSQL As String
        Try
            ' An empty code means the task is new. The name is looked up first, so a second task
            ' with an existing name is refused with an error instead of being inserted.
            If Code = "" Then   'INSERT
                oRs.Open("SELECT * FROM ""Tasks"" WHERE ""Name"" = '" & StrClean(Name, False) & "'", cnADO)
                If oRs.EOF Then
                    oRs.Close()
                    'Enregistrement dans la DB
                    oRs.Open("INSERT INTO ""Tasks""(""Name"", ""PlanifTimeOut"") VALUES(" _
                             & "'" & StrClean(Name, False) & "'" _
                             & ", " & TimeOut.ToString _
                             & ")", cnADO)

                    'Retourne le MaxCode de la tâche
                    sSQL = "SELECT MAX(""Code"") AS ""MaxCode"" FROM ""Tasks"""
                    ' The code returned is the highest Code in Tasks once the insert is done, and
                    ' it is read as the key given to the new row.
                    oRs.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    Dim vRtn As Integer = CInt(oRs.Fields("MaxCode").Value)
                    oRs.Close()

                    Return vRtn
                Else
                    ' This is thrown inside the outer Try, so the caller sees it with a prefix, as
                    ' 'SaveTask : INSERT : ...'.
                    Throw New Exception("INSERT : La tâche avec le nom '" & Name & "' existe déjà dans la base de données!")
                End If
            Else    'Update()
                Try
                    ' A non-numeric Code fails in CInt before the SQL is sent. Nothing here checks
                    ' that a row matched, and the existing code is returned either way.
                    oRs.Open("UPDATE ""Tasks"" SET " _
                             & """Name"" = '" & StrClean(Name, False) & "'" _
                             & ", ""PlanifTimeOut"" = " & TimeOut.ToString _
                             & " WHERE ""Code"" = " & CInt(Code).ToString, cnADO)
                    Return CInt(Code)
                Catch ex1 As Exception
                    ' Errors get two prefixes: for example, Code '5' failing gives 'SaveTask :
                    ' UPDATE Task n°5 : ' followed by the driver message.
                    Throw New Exception("UPDATE Task n°" & Code & " : " & ex1.Message)
                End Try
            End If
        Catch ex As Exception
            Throw New Exception("SaveTask : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Supprime la tâche de la DB
    ''' </summary>
    Public Sub Remove()
        Dim oRs As New ADODB.Recordset
        Dim sSQL As String
        Try
            ' Unlike Load, an empty code is an error here, and it reaches the caller as
            ' 'RemoveTask : Le code de la tâche est vide !'.
            If Code <> "" Then
                sSQL = "DELETE FROM ""Tasks"" WHERE ""Code"" = " & CInt(Code).ToString
                oRs.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Else
                Throw New Exception("Le code de la tâche est vide !")
            End If
        Catch ex As Exception
            Throw New Exception("RemoveTask : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Charge une tâche à partir de la DB
    ''' </summary>
    Public Sub Load()
        Dim oRs As New ADODB.Recordset
        Dim sSQL As Object
        Try
            'Chargement en DB
            If Code <> "" Then
                ' An empty code skips the query and leaves Name and TimeOut unchanged, without any
                ' error. A null PlanifTimeOut comes back as 60, the same as the field's default.
                sSQL = "SELECT ""Name"", COALESCE(""PlanifTimeOut"", 60) AS ""PlanifTimeOut"" FROM ""Tasks"" WHERE ""Code"" = " & CInt(Code).ToString
                oRs.Open(sSQL, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                ' A missing row raises an error, which the Catch below prefixes with the task
                ' code.
                If oRs.EOF Then
                    oRs.Close()
                    Throw New Exception("La tâche n'existe pas dans la base de données !")
                Else
                    Me.Name = oRs.Fields("Name").Value.ToString
                    Me.TimeOut = CInt(oRs.Fields("PlanifTimeOut").Value)
                    oRs.Close()
                End If
            End If
        Catch ex As Exception
            Throw New Exception("LoadTask n°" & Code & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exécute la tâche
    ''' </summary>
    Public Sub Execute()
        Const FuncName As String = "ExecuteTask("
        ' Log prefix holding the code and name, for example 'ExecuteTask(4 - Night) ' for code 4
        ' and name Night. Name is whatever was set or loaded before the call.
        Dim sFuncName As String = FuncName & Code & " - " & Name & ") "
        Dim oDT As New DataTable
        Try
            If Code <> "" Then
                ' Only emtService runs the scheduled path; any other mode takes the manual branch.
                If ExecMode = enExecMode.emtService Then
                    AddLog(sFuncName, "Mode service", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tFULL)
                    AddLog(sFuncName, "Récupération des exports mis dans la boucle d'erreurs", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                    'Exports en erreurs
                    Dim sSQL As String = "SELECT e.* FROM ""CRExports"" e INNER JOIN ""CRFiles"" f ON f.""Code"" = e.""CRFileCode"" " _
                                         & "WHERE f.""TaskCode"" = " & CInt(Me.Code).ToString _
                                         & " AND e.""ErrorsCounter"" > 0 " _
                                         & " AND e.""ErrorsCounter"" < e.""AfterScriptErrorsLoopNbMax""" _
                                         & " AND e.""IsExecuting"" = 0"
                    ' The query keeps exports of this task's files that are not flagged as
                    ' executing and whose ErrorsCounter is at least 1 and below
                    ' AfterScriptErrorsLoopNbMax. For example, with a maximum of 3, counters 1 and
                    ' 2 are retried, while 0 and 3 are not.
                    AddLogForQuery(sFuncName, sSQL, "IXVINOR_CrystalParams")
                    oDT = QueryToDataTable(cnADO, sSQL, "")
                    For Each oDR As DataRow In oDT.Rows
                        Dim sCRExportCode As String = oDR.Item("Code").ToString
                        AddLog(sFuncName, "Boucle d'erreurs : Récupération de l'export n°" & sCRExportCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                        Dim oExport As New clsExport(sCRExportCode, cnADO, ExecMode)
                        oExport.Load()

                        AddLog(sFuncName, "Boucle d'erreurs : Exécution de l'export n°" & sCRExportCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tLOW)
                        ' Exports run one by one, before any planification. An exception from one
                        ' of them stops this loop and the rest of Execute, and goes to the Catch.
                        oExport.Execute()
                    Next

                    'On vérifie si la tâche associée à la planification, est en cours d'exécution (délaie d'exécution)
                    AddLog(sFuncName, "Récupération des planifications de la tâche", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                    ' IsRunning is 'N' when DateRunningExecution plus TimeOut seconds is not later
                    ' than now, and a null date counts as 1900-01-01. For example, with TimeOut 60
                    ' and a run started 30 seconds ago, the limit is 30 seconds ahead, which gives
                    ' 'Y'.
                    sSQL = "SELECT *, CASE WHEN DATEADD(SECOND, " & Me.TimeOut.ToString & ", ISNULL(DateRunningExecution, '1900-01-01')) <= GETDATE() THEN 'N' ELSE 'Y' END 'IsRunning' " _
                           & "FROM Planifications WHERE TaskCode = " & CInt(Code).ToString

                    ' When IsHanaParamsCon is set, the same test is rebuilt with the other
                    ' dialect's functions and quoting; the condition and the 'N'/'Y' result stay
                    ' the same.
                    If IsHanaParamsCon Then
                        sSQL = "SELECT *, CASE WHEN ADD_SECONDS(COALESCE(""DateRunningExecution"", '19000101')," & Me.TimeOut.ToString & ") <= current_timestamp THEN 'N' ELSE 'Y' END ""IsRunning"" " _
                           & "FROM ""Planifications"" WHERE ""TaskCode"" = " & CInt(Code).ToString
                    End If

                    AddLogForQuery(sFuncName, sSQL, "IXVINOR_CrystalParams")
                    oDT = QueryToDataTable(cnADO, sSQL, "")
                    For Each oDR As DataRow In oDT.Rows
                        ' Only planifications outside their running window are loaded and run; the
                        ' others are only logged. This way a run still inside TimeOut is not
                        ' started a second time by this method.
                        If oDR.Item("IsRunning") = "N" Then
                            Dim sPlanifCode As String = oDR.Item("Code").ToString
                            AddLog(sFuncName, "Planification n°" & sPlanifCode & " n'est pas en cours d'exécution", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)

                            AddLog(sFuncName, "Récupération de la planification n°" & sPlanifCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                            Dim oPlanif As New clsPlanif(sPlanifCode, cnADO, Me.ExecMode)
                            oPlanif.Load()

                            AddLog(sFuncName, "Exécution de la planification n°" & sPlanifCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tMEDIUM)
                            oPlanif.Execute()
                        Else
                            AddLog(sFuncName, "Planification n°" & oDR.Item("Code").ToString & " est en cours d'exécution", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                        End If
                    Next
                Else
                    AddLog(sFuncName, "Mode manuel", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tFULL)
                    ' Manual mode ignores planifications, error counters and the running window,
                    ' and runs every report file linked to the task in the order the query returns
                    ' them.
                    Dim sSQL As String = "SELECT ""Code"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & CInt(Code).ToString
                    AddLogForQuery(sFuncName, sSQL, "IXVINOR_CrystalParams")
                    oDT = QueryToDataTable(cnADO, sSQL, "")
                    For Each oDR As DataRow In oDT.Rows
                        Dim sFileCode As String = oDR.Item("Code").ToString
                        AddLog(sFuncName, "Récupération du fichier n°" & sFileCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
                        Dim oFile As New clsFileRPT(sFileCode, cnADO, Me.ExecMode)
                        oFile.Load()

                        AddLog(sFuncName, "Exécution du fichier n°" & sFileCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.tMEDIUM)
                        oFile.Execute()
                    Next
                End If
            Else
                Throw New Exception("Le code de la tâche est vide !")
            End If
        Catch ex As Exception
            ' Manual mode shows the message in a box. Every other mode writes the message and
            ' stack trace to the event log and then tries to mail support. The exception is not
            ' rethrown in either mode.
            If Me.ExecMode = enExecMode.emtManuel Then
                MsgBox("ExecuteTask : " & ex.Message)
            Else
                EventLog.WriteEntry("B1-CrystalBox", ex.Message & ex.StackTrace, EventLogEntryType.Error)
                With AdocnParams
                    'Récupère les infos SMTP les plus à jour
                    Dim ServeurSMTP As String = GlobalGetSetting("B1-CrystalBox", "Params", "tServeurSMTP", "", Nothing)
                    Dim UseSSL As Boolean = GlobalGetSetting("B1-CrystalBox", "Params", "cUseSSL", False, Nothing)
                    Dim SMTPAuth As Boolean = GlobalGetSetting("B1-CrystalBox", "Params", "cSMTPAuth", False, Nothing)
                    Dim LoginSMTP As String = GlobalGetSetting("B1-CrystalBox", "Params", "tLoginSMTP", "", Nothing)
                    Dim PasswordSMTP As String = StrDecrypt(GlobalGetSetting("B1-CrystalBox", "Params", "tPasswordSMTP", "", Nothing), B1CrystalBox_Tools.K, False)

                    Dim oMailer As IXVINOR_Mail.MailTools
                    If EmailSupport <> "" Then
                        Dim Sujet As String = "[" & My.Computer.Name & "] Erreur du service B1-CrystalBox"
                        ' With authentication off, an empty login and password are passed instead
                        ' of the stored ones.
                        If SMTPAuth Then
                            oMailer = New IXVINOR_Mail.MailTools(EmailExp, EmailSupport,
                                                                         Sujet,
                                                                         "L'erreur suivante a été levée : " & ex.Message & Chr(13) & Chr(10) & " Un redémarrage du service B1-CrystalBox a été programmé dans 2 minutes",
                                                                         ServeurSMTP, LoginSMTP, PasswordSMTP, False, Nothing, UseSSL)
                        Else
                            oMailer = New IXVINOR_Mail.MailTools(EmailExp, EmailSupport, Sujet, "L'erreur suivante a été levée : " & ex.Message & Chr(13) & Chr(10) & " Un redémarrage du service B1-CrystalBox a été programmé dans 2 minutes", ServeurSMTP, "", "", False, Nothing, UseSSL)
                        End If

                        ' A failed send is only written to the event log as an error.
                        If Not oMailer.Send(True) Then
                            EventLog.WriteEntry("B1-CrystalBox", "B1-CrystalBox : ExceptionTask : Le mail d'erreur au support n'a pas pu être envoyé", EventLogEntryType.Error)
                        End If
                    Else
                        ' Without a support address, no mail is attempted and only a warning is
                        ' logged.
                        EventLog.WriteEntry("B1-CrystalBox", "B1-CrystalBox : ExceptionTask : L'email de support n'a pas été renseigné", EventLogEntryType.Warning)
                    End If
                End With
            End If
        End Try
    End Sub

End Class
