' Provides the add-on's logging, DI transaction bracketing and user messages on the shared
' SBOTools class. InitLogTable creates the log, archive and log-parameter user tables and an
' archive procedure. AddLog formats a line, writes it to a file and/or queues an insert statement
' in the shared logs list. FlushLog then runs those queued statements against the database.
' StartTransaction and EndTransaction wrap a DI transaction, snapshotting two link collections so
' a rollback can restore them, and EndTransaction flushes the queued log inserts once the DI
' transaction is closed; the status bar helpers feed AddLog according to LogAutoType.
Option Explicit On

Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools

#Region "Version SBO"
#End Region

#Region "LOG"

    ''' <summary>
    ''' For each table that UDTExists reports missing, the table is created with no object type and
    ''' then its fields are added one at a time. The first nonzero return code from any Add ends the
    ''' function with False, and whatever was created before that step stays in place. A table that
    ''' already exists is skipped as a whole, so no field is ever added to an existing table. True
    ''' is returned only after the archive procedure check has run.
    ''' </summary>
    Public Shared Function InitLogTable() As Boolean
        'Initialisation des paramètres de log
        Dim UDTParamdt As SAPbobsCOM.UserTablesMD = Nothing
        Dim UDFParamdt As SAPbobsCOM.UserFieldsMD = Nothing
        Dim RetCode As Integer
        ' The live log table and the archive table get an identical field list, because the
        ' archive procedure copies rows between them with select *, which depends on matching
        ' columns.
        For Each TableName As String In {"IXVINOR_SBOTLog", "IXVINOR_SBOTLogArc"}
            If Not UDTExists(TableName) Then
                UDTParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
                UDTParamdt.TableName = TableName
                UDTParamdt.TableDescription = "Logs IXVINOR_SBOTools"
                UDTParamdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                RetCode = UDTParamdt.Add()
                ' Each metadata object is released immediately after its Add, before RetCode is
                ' tested, so an early Return False does not keep that COM object alive.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDTParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                ' DateTime is stored as text; AddLog fills it as "yyyy-MM-dd HH:mm:ss", whose
                ' zero-padded, year-first form sorts in time order.
                UDFParamdt.Name = "DateTime"
                UDFParamdt.Description = "Date et heure"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFParamdt.EditSize = 50
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "Login"
                UDFParamdt.Description = "Login SBO"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFParamdt.EditSize = 30
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "UserName"
                UDFParamdt.Description = "Utilisateur Win"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFParamdt.EditSize = 100
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "HostName"
                UDFParamdt.Description = "Poste"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFParamdt.EditSize = 100
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "Details"
                UDFParamdt.Description = "Details"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "Level"
                UDFParamdt.Description = "Level"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If

                UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
                UDFParamdt.TableName = TableName
                UDFParamdt.Name = "TypeSBO"
                UDFParamdt.Description = "Type SBO"
                UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UDFParamdt.Size = 30
                RetCode = UDFParamdt.Add()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
                If RetCode <> 0 Then
                    Return False
                End If
            End If
        Next

        ' In the parameter table, the defaults are "*" for Username and Hostname, "-" for the two
        ' Y/N flags and -1 for the two numeric levels. A new row takes these values when the
        ' columns are left empty.
        If Not UDTExists("IXVINOR_SBOTLogP") Then
            UDTParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            UDTParamdt.TableName = "IXVINOR_SBOTLogP"
            UDTParamdt.TableDescription = "Param. Logs IXVINOR_SBOTools"
            UDTParamdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            RetCode = UDTParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDTParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "Username"
            UDFParamdt.Description = "Username"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDFParamdt.Size = 30
            UDFParamdt.DefaultValue = "*"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "Hostname"
            UDFParamdt.Description = "Hostname"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDFParamdt.Size = 30
            UDFParamdt.DefaultValue = "*"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "LogInFile"
            UDFParamdt.Description = "LogInFile"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDFParamdt.Size = 1
            ' Each Value/Description pair is pushed into the list with ValidValues.Add. The field
            ' accepts Y, N or "-", and "-" is also its default.
            UDFParamdt.ValidValues.Value = "Y"
            UDFParamdt.ValidValues.Description = "Yes"
            UDFParamdt.ValidValues.Add()
            UDFParamdt.ValidValues.Value = "N"
            UDFParamdt.ValidValues.Description = "No"
            UDFParamdt.ValidValues.Add()
            UDFParamdt.ValidValues.Value = "-"
            UDFParamdt.ValidValues.Description = "UserReg Pref."
            UDFParamdt.DefaultValue = "-"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "LogInDB"
            UDFParamdt.Description = "LogInDB"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDFParamdt.ValidValues.Value = "Y"
            UDFParamdt.ValidValues.Description = "Yes"
            UDFParamdt.ValidValues.Add()
            UDFParamdt.ValidValues.Value = "N"
            UDFParamdt.ValidValues.Description = "No"
            UDFParamdt.ValidValues.Add()
            UDFParamdt.ValidValues.Value = "-"
            UDFParamdt.ValidValues.Description = "UserReg Pref."
            UDFParamdt.Size = 1
            UDFParamdt.DefaultValue = "-"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "LogLevel"
            UDFParamdt.Description = "LogLevel"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UDFParamdt.DefaultValue = "-1"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "LogAutoType"
            UDFParamdt.Description = "LogAutoType"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UDFParamdt.DefaultValue = "-1"
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If

            UDFParamdt = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            UDFParamdt.TableName = "IXVINOR_SBOTLogP"
            UDFParamdt.Name = "LogFile"
            UDFParamdt.Description = "LogFile"
            UDFParamdt.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDFParamdt.Size = 250
            UDFParamdt.DefaultValue = ""
            RetCode = UDFParamdt.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
            If RetCode <> 0 Then
                Return False
            End If
        End If

        If Not UDTParamdt Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDTParamdt)
        End If
        If Not UDFParamdt Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDFParamdt)
        End If
        UDTParamdt = Nothing
        UDFParamdt = Nothing
        ' Forces a collection so the metadata wrappers released and dropped above are cleaned up
        ' before the recordset below is requested.
        GC.Collect()

        'Création de la proc d'archivage en 7.3
        Dim oRecordSet As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        ' The procedure is created only when it is absent; an existing procedure is never replaced
        ' or altered. Both variants move rows dated on or before a pivot seven days back from the
        ' log table to the archive table and then delete them from the log.
        Try
            If Not IsB1HVersion Then
                ' The check looks in sysobjects for a stored procedure (xtype 'P') with this name;
                ' an empty result (EoF) means it must be created.
                oRecordSet.DoQuery("SELECT 1 FROM sysobjects WHERE name='IXVINOR_ArchiveLog' and xtype='P'")
                If oRecordSet.EoF Then
                    Dim strSQL As String
                    ' The statement pieces are joined with tab characters, which T-SQL treats as
                    ' whitespace, so the whole body runs as one create statement. The pivot keeps
                    ' the time of day: a run at 10:00 moves rows stamped up to 10:00 seven days
                    ' earlier.
                    strSQL = "create proc IXVINOR_ArchiveLog as" & vbTab & vbTab &
                        "begin tran" & vbTab & vbTab &
                        "declare @DatePivot as datetime" & vbTab & vbTab &
                        "select @DatePivot =DateAdd(d,-7,GetDate())" & vbTab & vbTab &
                        "insert into [@IXVINOR_SBOTLogArc] select * from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab &
                        "delete from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab &
                        "commit tran"
                    oRecordSet.DoQuery(strSQL)
                End If
            Else
                ' The lookup is limited to the current company's schema. The company database name
                ' goes through StrClean before it is embedded in the query text.
                oRecordSet.DoQuery("SELECT 1 FROM ""SYS"".""OBJECTS"" where ""OBJECT_NAME""='IXVINOR_ArchiveLog' and ""OBJECT_TYPE""='PROCEDURE' and ""SCHEMA_NAME""='" & StrClean(SBOcomp.CompanyDB, False) & "'")
                If oRecordSet.EoF Then
                    Dim strSQL As String
                    ' This SQLScript variant builds its pivot from Current_Date, so it falls at
                    ' the start of the day seven days back. The T-SQL variant keeps the current
                    ' time of day instead.
                    strSQL = "create procedure ""IXVINOR_ArchiveLog"" " & vbCrLf &
                        "LANGUAGE SQLSCRIPT " & vbCrLf &
                        "AS " & vbCrLf &
                        "DatePivot timestamp; " & vbCrLf &
                        "begin " & vbCrLf &
                        "DatePivot:= ADD_DAYS(Current_Date,-7) ; " & vbCrLf &
                        "insert into ""@IXVINOR_SBOTLOGARC"" select * from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbCrLf &
                        "delete from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbCrLf &
                        "end"
                    oRecordSet.DoQuery(strSQL)
                End If
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Catch ex As Exception
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            Throw ex
        End Try

        Return True
    End Function
    ''' <summary>
    ''' A message is kept only when pLevel &lt;= LogLevel, so lower numbers are more important. For
    ''' example, with LogLevel 3, levels 0 to 3 are written and level 5 is dropped. The file line is
    ''' written at once. The database insert is only queued here and runs later in FlushLog.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pLevel As Integer, ByVal Type As SAPbouiCOM.BoStatusBarMessageType)
        If pLevel <= LogLevel Then
            Dim strMessage As String = ""
            strMessage = Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & " - " & pLevel.ToString & " - " & Type.ToString & " - "
            ' The file line falls back to "N/A" when no company object exists. The database branch
            ' below reads SBOcomp.UserName without that check, so LogInDB needs a connected
            ' company.
            If Not SBOcomp Is Nothing Then
                strMessage &= SBOcomp.UserName
            Else
                strMessage &= "N/A"
            End If
            strMessage &= " - " & System.Environment.UserName & " - " & System.Environment.MachineName & " - " & pMessage


            If LogInFile Then FileWrite(LogFile, strMessage & vbCrLf, True, False, Nothing)

            If LogInDB Then
                Dim sql As String = ""

                ' In the T-SQL branch, the next Code is computed inside the statement itself: the
                ' largest numeric Code plus one, left-padded to eight digits. Example: a maximum
                ' of 41 gives "42", and stuff('00000000', 7, 2, '42') gives '00000042'. An empty
                ' table gives 0 + 1, so '00000001'.
                If Not IsB1HVersion Then
                    sql = "begin tran" & vbCrLf
                    sql &= "declare @NextCode as varchar(8) ;" & vbCrLf
                    sql &= "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_SBOTLog] updlock ; " & vbCrLf
                    sql &= "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbCrLf
                End If
                ' The statement is shared by both branches. In the SQLScript branch, @NextCode
                ' stays a literal placeholder that FlushLog later replaces with a quoted code. In
                ' the T-SQL branch, it is the variable declared above. Every text value passes
                ' through StrClean before it is embedded.
                sql &= "insert into ""@IXVINOR_SBOTLOG"" (""Code"",""Name"", ""U_DateTime"", ""U_Login"",""U_UserName"",""U_HostName"",""U_Details"", ""U_Level"", ""U_TypeSBO"") VALUES (@NextCode, @NextCode, '" & StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) & "', '" & StrClean(SBOcomp.UserName, False) & "','" & StrClean(System.Environment.UserName, False) & "','" & StrClean(System.Environment.MachineName, False) & "','" & StrClean(pMessage, False) & "'," & pLevel.ToString & ",'" & StrClean(Type.ToString, False) & "')"

                If Not IsB1HVersion Then
                    sql &= "; " & vbCrLf
                    sql &= "commit" + vbCrLf
                End If

                ' While the DI company is in a transaction, the statement stays queued until
                ' EndTransaction calls FlushLog after that transaction is closed. Otherwise it is
                ' flushed right away.
                logs.Add(sql)
                If Not SBOcomp.InTransaction Then FlushLog()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Without a type, -1 is cast to the enum. Since that is not a named member, ToString writes
    ''' "-1" in the type column.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, Optional ByVal pLevel As Integer = 0)
        AddLog(pMessage, pLevel, CType(-1, SAPbouiCOM.BoStatusBarMessageType))
    End Sub
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal Type As SAPbouiCOM.BoStatusBarMessageType)
        AddLog(pMessage, 0, Type)
    End Sub

    ''' <summary>
    ''' The text from GetSystemInfos is logged at level 3 by default, so it is dropped whenever
    ''' LogLevel is below 3.
    ''' </summary>
    Public Shared Sub LogSystemInfos(Optional ByVal pLevel As Integer = 3)
        AddLog(GetSystemInfos(), pLevel)
    End Sub

    ''' <summary>
    ''' Each queued statement is executed, and a failing one is retried once. If the retry also
    ''' fails, the first error is noted in the log file when LogInFile is set, and the loop moves
    ''' on. In the SQLScript branch, the table is locked exclusively and the current maximum Code is
    ''' read once. Queued statements are then numbered in sequence, and a final COMMIT releases the
    ''' lock. Example: a maximum of "00000041" gives '00000042' to the first statement and
    ''' '00000043' to the next.
    ''' </summary>
    Public Shared Sub FlushLog()
        Dim strNextCode As String = "00000000"
        Dim oRecordSet As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        Try
            If IsB1HVersion Then
                oRecordSet.DoQuery("LOCK TABLE ""@IXVINOR_SBOTLOG"" IN EXCLUSIVE MODE")
                oRecordSet.DoQuery("SELECT MAX(""Code"") FROM ""@IXVINOR_SBOTLOG""")
                ' Using the current maximum Code plus one gives the same numbering as the T-SQL
                ' branch. The exclusive lock keeps other sessions from taking the same Code before
                ' the COMMIT.
                strNextCode = Format(xVal(GetStr(oRecordSet.Fields.Item(0).Value, False)) + 1, "00000000")
            End If

            For Each vnt As String In logs
                Try
                    If IsB1HVersion Then
                        vnt = vnt.Replace("@NextCode", "'" & strNextCode & "'")
                    End If
                    oRecordSet.DoQuery(vnt)
                Catch ex As Exception
                    Try
                        oRecordSet.DoQuery(vnt)
                    Catch ex2 As Exception
                        If LogInFile Then
                            FileWrite(LogFile, "Attention : impossible d'enregistrer le log dans la base de données : " & ex.Message & vbCrLf, True, False, Nothing)
                        End If
                    End Try
                End Try

                ' The counter advances after every statement, including failed ones. In the T-SQL
                ' branch the counter is not used, because Codes come from the statement itself.
                strNextCode = Format(xVal(GetStr(strNextCode, False)) + 1, "00000000")
            Next

            If IsB1HVersion Then
                oRecordSet.DoQuery("COMMIT")
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
        Catch ex As Exception
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            Throw
        End Try

        ' The queue is cleared only when the whole flush succeeds. If the lock, the max read or
        ' the commit throws, the statements stay queued and are retried on the next FlushLog.
        logs.Clear()
    End Sub
#End Region

#Region "Transactions"
    ''' <summary>
    ''' The shared InTransaction flag allows only one transaction at a time; a second call logs at
    ''' level 1 and throws. The two link collections are copied into their SAV snapshots before the
    ''' DI transaction starts, and alerts are turned off while it runs. The start message is logged
    ''' before the DI transaction begins, so its insert is flushed at once.
    ''' </summary>
    Public Shared Sub StartTransaction(Optional ByVal pInfos As String = "")
        If Not InTransaction Then
            AddLog("Début de transaction : " & pInfos, 5)
            CopyCol(colBackupLinkCustomerEquipmentCard, SAVcolBackupLinkCustomerEquipmentCard)
            CopyCol(colBackupLinkServiceContract, SAVcolBackupLinkServiceContract)
            InTransaction = True
            SBOcomp.StartTransaction()
            If Not SBOapp Is Nothing Then SBOapp.Company.EnableAlerts = False
        Else
            AddLog("Tentative de début de transaction échouée : transaction déjà ouverte", 1)
            Throw New Exception("Transaction déja ouverte. Impossible d'en ouvrir une autre")
        End If
    End Sub

    ''' <summary>
    ''' The DI transaction is ended only if DI still reports it open, because it may already have
    ''' been rolled back; that case is logged instead when pLogIfRollback is set. On a rollback, the
    ''' link collections are restored from the snapshots taken in StartTransaction. Calling this
    ''' with no open transaction throws. Alerts are turned back on whether the call succeeds or
    ''' throws.
    ''' </summary>
    Public Shared Sub EndTransaction(ByVal pType As SAPbobsCOM.BoWfTransOpt, Optional ByVal pLogIfRollback As Boolean = True, Optional ByVal pLogLevel As Integer = 3, Optional ByVal pMessageBoxIfRollback As Boolean = False, Optional ByVal pMessageBox_Text As String = "Opération annulée")
        Try
            If InTransaction Then
                If SBOcomp.InTransaction Then
                    SBOcomp.EndTransaction(pType)
                    If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                        If pLogIfRollback Then
                            AddLog("Rollback DI effectué", 3)
                        End If
                    End If
                Else
                    If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                        If pLogIfRollback Then
                            AddLog("Rollback DI déja effectué", 3)
                        End If
                    End If
                End If
                If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                    CopyCol(SAVcolBackupLinkCustomerEquipmentCard, colBackupLinkCustomerEquipmentCard)
                    CopyCol(SAVcolBackupLinkServiceContract, colBackupLinkServiceContract)
                    If pMessageBoxIfRollback Then SBOapp.MessageBox(pMessageBox_Text, 1, "Ok", "", "")
                End If
                InTransaction = False

                ' The flush runs after the flag is cleared and the DI transaction has ended, so
                ' the log inserts queued during the transaction execute outside it.
                FlushLog()
            Else
                Throw New Exception("Aucune transaction ouverte. Impossible de fermer la transaction")
            End If
            If Not SBOapp Is Nothing Then SBOapp.Company.EnableAlerts = True
        Catch ex As Exception
            If Not SBOapp Is Nothing Then SBOapp.Company.EnableAlerts = True
            Throw
        End Try
    End Sub
#End Region

#Region "Messages"
    ''' <summary>
    ''' LogAutoType selects which status bar messages are also logged. LogAll logs every type,
    ''' LogError logs only errors, and LogWarningAndError logs both errors and warnings. In VB, And
    ''' binds tighter than OrElse, so each mode is paired with its own type test.
    ''' </summary>
    Public Shared Sub StatusBarSetText(ByVal pMessage As String,
                   Optional ByVal Seconds As SAPbouiCOM.BoMessageTime = 20,
                   Optional ByVal Type As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        If LogAutoType <> EnumLogType.LogNone Then
            If LogAutoType = EnumLogType.LogAll _
            OrElse LogAutoType = EnumLogType.LogError And Type = SAPbouiCOM.BoStatusBarMessageType.smt_Error _
            OrElse LogAutoType = EnumLogType.LogWarningAndError And (Type = SAPbouiCOM.BoStatusBarMessageType.smt_Error _
            Or Type = SAPbouiCOM.BoStatusBarMessageType.smt_Warning) Then
                ' Errors map to level 0, warnings to 1 and everything else to 3. An error
                ' therefore passes any LogLevel of 0 or higher, while a success message needs
                ' LogLevel 3 or higher.
                Dim nLevel As Integer
                Select Case Type
                    Case SAPbouiCOM.BoStatusBarMessageType.smt_Warning
                        nLevel = 1
                    Case SAPbouiCOM.BoStatusBarMessageType.smt_Error
                        nLevel = 0
                    Case Else
                        nLevel = 3
                End Select
                AddLog(pMessage, nLevel, Type)
            End If
        End If
        ' The status bar text is shown only when a UI application object exists; logging above
        ' happens either way.
        If Not SBOapp Is Nothing Then SBOapp.StatusBar.SetText(pMessage, Seconds, Type)
    End Sub
    ''' <summary>
    ''' Translates the boolean flag into the error or success message type for StatusBarSetText. An
    ''' error message can therefore be auto-logged under any LogAutoType except LogNone.
    ''' </summary>
    Public Shared Sub SetStatusBarMessage(ByVal pMessage As String,
                             Optional ByVal Seconds As SAPbouiCOM.BoMessageTime = 20,
                             Optional ByVal IsError As Boolean = True)
        If IsError Then
            StatusBarSetText(pMessage, Seconds, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Else
            StatusBarSetText(pMessage, Seconds, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End If
    End Sub
    ''' <summary>
    ''' The message is first echoed as a warning in the status bar when a UI application exists. A
    ''' MessageBox is then built with the message and the title.
    ''' </summary>
    Public Shared Sub SetMessageBox(ByVal pMessage As String, ByVal pTitre As String)
        If Not SBOapp Is Nothing Then SBOapp.StatusBar.SetText(pMessage, 5, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
        Dim MsgBox As New MessageBox(pMessage, pTitre)
    End Sub
#End Region

End Class
