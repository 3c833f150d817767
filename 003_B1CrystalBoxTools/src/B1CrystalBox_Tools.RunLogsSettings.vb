' Checks that each configured SAP database can be reached, then runs every task listed in the
' parameter database, and provides the logging and configuration lookups the scheduler uses.
' executeAll reads the database names from the general settings and connects to each one through
' the shared connection it is given. It then reads the task codes and loads and runs each task,
' either on a new thread or inline, depending on a flag in the Config table. The general settings,
' the thread flag and the support email are all read through AdocnParams, so that connection must
' be usable before these methods run. ConnectDBParams returns a connection to the parameter
' database and offers to create that database when opening it fails.
Imports System.Data.SqlClient
Imports System.Threading
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports LorriNo

Partial Public Class B1CrystalBox_Tools

    ''' <summary>
    ''' SAP and Win are the only distinct values. Sbo is an alias of SAP, and Planif and frmPlanif
    ''' are aliases of Win, so a comparison cannot tell an alias from its target.
    ''' </summary>
    Public Enum enFormManager
        SAP
        Win
        Sbo = SAP
        Planif = Win
        frmPlanif = Win
    End Enum
    ''' <summary>
    ''' A failed connection to one database is only logged, and the loop moves on to the next. pCn
    ''' is passed ByRef to each connection call and is then used to read the Tasks table.
    ''' </summary>
    Public Shared Sub executeAll(ByVal pExecMode As enExecMode, ByRef pCn As ADODB.Connection)

        Dim funcName As String = "ExecuteAll"

        Dim rs As New ADODB.Recordset

        Try

            Dim gs As IXVINOR_GeneralServiceSettings.clsGeneralSetting = GetGeneralSetting()
            For I As Integer = 0 To gs.DBCount - 1
                Dim connectedDB As String = gs.DBItem(I).name
                Try
                    ConnectSBOWithCnxName(connectedDB, pCn)
                    AddLog(funcName, "Vérification des connexions avant lancement par thread : connexion avec la BDD SAP " & connectedDB & " connectée", IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IXVINOR_Details)
                Catch ex As Exception
                    AddLog(funcName, "Vérification des connexions avant lancement par thread : Erreur sur la connexion avec la BDD SAP " & connectedDB & " avec le message suivant : " & ex.Message, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IXVINOR_Errors)
                End Try
            Next

        Catch ex As Exception
            ' An error here comes from reading the settings, before rs has been opened, so rs is
            ' only released.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
            Throw New Exception("executeAll.VerificationsCnx : " & ex.Message)
        End Try

        'tâches
        Try
            'Exécute toutes les tâches
            Dim sql = "SELECT ""Code"" FROM ""Tasks"""
            AddLogForQuery(funcName, sql, DatabaseName)
            rs.Open(sql,
                    pCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Dim myTask As clsTask = Nothing
            Dim taskCode As String = ""
            Do Until rs.EOF
                taskCode = rs.Fields("Code").Value.ToString
                Try
                    AddLog(funcName, "Lancement du Thread pour la tâche n°" & taskCode, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IXVINOR_Debug)
                    myTask = New clsTask(taskCode, pCn, pExecMode)
                    myTask.Load()
                    If IsExeInThread() Then
                        ' Threads are started but never joined, so executeAll can return while
                        ' tasks are still running. The delegate is bound to the clsTask created in
                        ' the current iteration, so each thread gets its own task even though
                        ' myTask is reassigned.
                        Dim myThread As New Thread(AddressOf myTask.Execute)
                        myThread.Start()
                    Else
                        myTask.Execute()
                    End If
                Catch ex1 As Exception
                    AddLog(funcName, "Boucle des tâches -> tache n°" & taskCode & " : " & ex1.Message & ex1.StackTrace, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IXVINOR_Verbose)
                    ' A failure to load or start any task stops the whole loop. The outer Catch
                    ' wraps this message again, giving for example "executeAll.ExecuteTasks :
                    ' Boucle des tâches -> tache n°12 : ...".
                    Throw New Exception("Boucle des tâches -> tache n°" & taskCode & " : " & ex1.Message)
                End Try
                rs.MoveNext()
            Loop
            rs.Close()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing

        Catch ex As Exception
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
            Throw New Exception("executeAll.ExecuteTasks : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Inserts one row into Logs. pExportCode is concatenated without quotes, so it must be the
    ''' text of a numeric value.
    ''' </summary>
    Public Shared Sub AddLogInDBParams(ByVal pExportCode As String, ByVal pCommande As String, ByVal pLog As String, ByVal pExecutionTime As Double, ByRef pCnADO As ADODB.Connection, ByVal pExecModeExport As enExecMode, Optional pPasswordToHide As String = "")
        Dim myCommande As String = pCommande
        If pPasswordToHide <> "" Then
            ' For example, with pPasswordToHide "abc", "/setpassword:abc" becomes
            ' "/setpassword:********". An empty password leaves the command unchanged.
            myCommande = myCommande.Replace("/setpassword:" & pPasswordToHide, "/setpassword:********")
        End If
        ' Manual runs get the prefix "EXE MANUELLE : " in Commande. Text values pass through
        ' StrClean and the execution time through ValClean before they are placed in the SQL.
        Dim sSqlA = "INSERT INTO ""Logs""(""CRExportCode"", ""ExportDateTime"", ""Commande"", ""Details"", ""ExecutionTime"") " &
                    "VALUES(" & pExportCode & ", current_Timestamp, '" & IIf(pExecModeExport = enExecMode.Manually, "EXE MANUELLE : ", "") & IXVINOR_ClassLib.Objets.StrClean(myCommande) & "', '" & IXVINOR_ClassLib.Objets.strClean(pLog) & "', " & ValClean(pExecutionTime) & ")"
        Dim rs As New ADODB.Recordset
        rs.Open(sSqlA,
                pCnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
    End Sub
    Public Shared Sub AddLog(ByVal pPrefixLog As String, ByVal pMessage As String, ByVal pLevel As IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail)
        ' The logger is built once, from the general settings, on the first call. That first call
        ' therefore needs AdocnParams to be readable, and later changes to the settings are not
        ' picked up.
        If _GSlogger Is Nothing Then : _GSlogger = GetGeneralSetting.getLogger() : End If
        _GSlogger.AddLog(pPrefixLog & pMessage, pLevel)
    End Sub
    Public Shared Sub AddLogForQuery(ByVal pPrefixLog As String, ByVal pRequest As String, ByVal pDB As String)
        AddLog(pPrefixLog, "Requête sur la base de données """ & pDB & """ : " & pRequest, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IXVINOR_SQLQuery)
    End Sub
    ''' <summary>
    ''' Returns Nothing if the schema check fails, if the user cancels or declines creation, or if
    ''' creation fails. Any exception from GetAdocnParams or CheckInstall is treated as a missing
    ''' database and leads to the creation prompt.
    ''' </summary>
    Public Shared Function ConnectDBParams() As ADODB.Connection
        Dim myAdocn As ADODB.Connection = Nothing
        Dim Waiter As New IXVINOR_Waiter.clsWaiter()
        Waiter.Show("Connection à la base de paramétrage...", "CC")
        Try
            myAdocn = GetAdocnParams(False)
            Waiter.SetMessage("Vérification de la base de paramétrage...")
            If Not CheckInstall() Then
                Waiter.Close()
                MsgBox("La base de données n'est pas à jour !", MsgBoxStyle.Critical)
                Return Nothing
            End If
        Catch ex As Exception
            Waiter.Close()
            'cherche les paramètres de connexion à la bdd 
            If MsgBox("La base de paramétrage pour le planificateur de Crystal Report n'est pas créée." & Chr(13) & Chr(10) &
                          "Voulez-vous la créer ?", MsgBoxStyle.YesNo, "Installation de la base de paramétrage") = MsgBoxResult.Yes Then
                Dim frmPlanifCnxSQL As New frmPlanifCnxSQL()
                frmPlanifCnxSQL.ShowDialog()
                If Not frmPlanifCnxSQL.CloseOK Then
                    MsgBox("Vous avez annulé la création de la base de paramétrage. La base de données ne s'est pas créée !", MsgBoxStyle.Critical)
                    Return Nothing
                Else
                    'Recharge les données du serveur
                    ServerName = GlobalGetSetting(AppName, "Planification", "SQLServer", "localhost")
                    Waiter.Show("Création de la base de paramétrage...", "CC")
                    ' On success the Waiter stays open through the message box and is only closed
                    ' just before the connection is returned.
                    If CheckInstall() Then
                        MsgBox("La base de paramétrage a été créée.", MsgBoxStyle.Information)
                        myAdocn = GetAdocnParams(False)
                    Else
                        Waiter.Close()
                        MsgBox("La base de données n'a pas été créée !", MsgBoxStyle.Critical)
                        Return Nothing
                    End If
                End If
            Else
                MsgBox("La base de données n'a pas été créée !", MsgBoxStyle.Critical)
                Return Nothing
            End If
        End Try
        Waiter.Close()
        Return myAdocn
    End Function
    Public Shared Function IsExeInThread() As Boolean
        Dim dt As DataTable = ADOTools.QueryToDataTable(AdocnParams, "SELECT ""ExeInThread"" FROM ""Config""")
        ' If Config has no row, threaded execution is the default. Otherwise the first column of
        ' the first row is converted with CBool.
        If dt.Rows.Count = 0 Then
            Return True
        Else
            Return CBool(dt.Rows(0)(0))
        End If

    End Function
    Public Shared Function GetEmailSupport() As String
        Try
            ' COALESCE turns a null email into an empty string. A missing row fails on Rows(0),
            ' and that error is caught so the method returns "".
            Return CStr(ADOTools.QueryToDataTable("SELECT COALESCE(""EmailSupport"", '') FROM ""Config"" WHERE ""Code"" = 1", AdocnParams).Rows(0)(0))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function GetGeneralSetting() As IXVINOR_GeneralServiceSettings.clsGeneralSetting
        ' Only the Cnx row with Code 1 is used. Its GeneralSettings column holds XML that FromXML
        ' turns into the settings object, and a missing row raises an error.
        Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT ""GeneralSettings"" FROM ""Cnx"" WHERE ""Code"" = 1", AdocnParams, "GS")
        If dt.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de paramètres de connexion !")
        Else
            Return IXVINOR_GeneralServiceSettings.clsGeneralSetting.FromXML(CStr(dt.Rows(0)("GeneralSettings")))
        End If
    End Function
End Class
