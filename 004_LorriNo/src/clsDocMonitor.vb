' Records which documents are open, and by which workstation, process, Windows login and SAP
' login, in the shared user table IXVINOR_DocOuverts, so that another session can see that a
' document is already open. Init stores the UI application, the DI company and an optional ADO
' connection, may create the table, sets the two action modes that drive Enabled, starts the
' refresh timer and purges rows left by dead local processes. WriteOpen inserts a row, WriteUpdate
' refreshes its LastSeen stamp and WriteClose or the Clear methods delete rows. GetOpenState reads
' only rows that are still fresh. All state is Shared, and each query goes through ADOcnx when
' UseADOcnx is set, or through a DI Recordset otherwise.
Imports IXVINOR_ClassLib

Partial Public Class clsDocMonitor

    ''' <summary>
    ''' Modes held by the two Action properties. This code only tests for Ignore: any other value in
    ''' either property turns Enabled on.
    ''' </summary>
    Public Enum en_TypeAction
        Ignore
        Informe
        Bloque
    End Enum

    ''' <summary>
    ''' Created on demand by SetTimerAutoActu. Being WithEvents, each tick runs Timer_Tick. Its
    ''' Interval is also the default freshness window that GetOpenState uses.
    ''' </summary>
    Public Shared WithEvents TimerAutoActu As Timer = Nothing
    ''' <summary>
    ''' Timer_Tick calls AutoActu only while this is set. Init fills it from its argument or from
    ''' SBOTools.SBOapp.
    ''' </summary>
    Public Shared WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' DI company used for metadata and Recordset queries. Several methods fill it lazily from
    ''' SBOTools.SBOcomp when it is Nothing, so they can run before Init.
    ''' </summary>
    Public Shared SBOcomp As SAPbobsCOM.Company = Nothing
    ''' <summary>
    ''' Set only by Init, and only when a connection is passed. Nothing in this code sets it back to
    ''' False, so once it is True every query goes through ADOcnx.
    ''' </summary>
    Public Shared UseADOcnx As Boolean = False
    Public Shared ADOcnx As ADODB.Connection
    ''' <summary>
    ''' Product name of the running executable. It prefixes the status bar warning shown when the
    ''' index cannot be created.
    ''' </summary>
    Public Shared AppName As String = Application.ProductName

#Region "Verify installation"
    ''' <summary>
    ''' Creates the IXVINOR_DocOuverts table and its fields when they are missing, and returns True
    ''' if anything was created. A failure to create the table or a field throws, while a failed
    ''' index only shows a status bar message.
    ''' </summary>
    Public Shared Function CheckInstall() As Boolean
        'Returns True if something was changed in SAP Business One
        Dim BoolRet As Boolean = False

        ' CheckInstall does not depend on Init having run, so it takes the company from SBOTools
        ' when none is stored yet.
        If SBOcomp Is Nothing Then SBOcomp = SBOTools.SBOcomp

        '#############################################################################
        If Not SBOTools.UDTExists("IXVINOR_DocOuverts") Then
            ' The NoObject table type gives a plain table with only Code and Name as built-in
            ' columns. WriteOpen fills both with the same generated value.
            Dim oUserTableMD As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            'MANDATORY
            oUserTableMD.TableName = "IXVINOR_DocOuverts"
            'MANDATORY
            oUserTableMD.TableDescription = "Documents ouverts"

            'NO_OBJECT (Does not create a matching user defined object), 
            'MASTER_DATA (Creates a matching master data type object), 
            'MASTER_DATA_EXTENDED_NAMES(Master Data UDO that needs to have extended names), 
            'MASTER_DATA_MANY_TO_MANY (many to many Master Data UDO)
            'MASTER_DATA_CHILD(Master Data Child UDO), 
            'DOCUMENT(Creates a user defined object, document type), 
            'DOCUMENT_EXTENDED_NAMES(Document UDO that needs to have extended names)
            'DOCUMENT_LINE(Document UDO Line)
            oUserTableMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            ' Add returns an error code. A nonzero Integer converts to True, so this test means
            ' the same as the "<> 0" tests in the field blocks below.
            If oUserTableMD.Add() Then
                Throw New Exception("Impossible de créer la table IXVINOR_DocOuverts : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTableMD)
            End If
            ' Any creation makes the function return True, which tells the caller the schema
            ' changed.
            BoolRet = True
        End If

        ' Each field block follows the same pattern: skip if the field exists, create it as
        ' alphanumeric, throw on failure. The SQL below addresses these fields with a U_ prefix.
        ' Because ProcessID, Series and DocNum are text, the queries compare them as quoted
        ' strings.
        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "AppName") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "AppName"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Application"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'AppName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "HostName") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "HostName"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Poste"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'HostName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "ProcessID") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "ProcessID"
            ' The description of the UDF 
            oUserFieldsMD.Description = "ProcessID"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'ProcessID' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginWin") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "LoginWin"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Login Windows"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'LoginWin' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginSBO") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "LoginSBO"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Login SAP"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'LoginSBO' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "Series") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "Series"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Souche"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.Size = 250

            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'Series' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "DocNum") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "DocNum"
            ' The description of the UDF 
            oUserFieldsMD.Description = "Numero"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.Size = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'DocNum' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        ' FirstSeen and LastSeen are text holding "yyyy-MM-dd HH:mm:ss". The DATEDIFF filters in
        ' ClearOlderThan and GetOpenState depend on the database converting that text to a date.
        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "FirstSeen") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "FirstSeen"
            ' The description of the UDF 
            oUserFieldsMD.Description = "FirstSeen"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'FirstSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen") Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Set the table name 
            oUserFieldsMD.TableName = "IXVINOR_DocOuverts"
            ' The name of the UDF 
            oUserFieldsMD.Name = "LastSeen"
            ' The description of the UDF 
            oUserFieldsMD.Description = "LastSeen"
            ' Type of the UDF. string, numeric, float, date, memo 
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The Size of the UDF 
            oUserFieldsMD.EditSize = 250
            ' Add the UDF to the table.
            If oUserFieldsMD.Add <> 0 Then
                Throw New Exception("Impossible de créer le champ 'LastSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            End If
            BoolRet = True
        End If

        ' The index covers DocNum, which every update, close and open-state query filters on.
        ' Failing to create it only produces a long status bar message, so the install still
        ' counts as done.
        If Not SBOTools.IndexExists("IXVINOR_DocOuverts", "ixDocNum") Then
            If SBOTools.CreateIndex("IXVINOR_DocOuverts", "ixDocNum", "DocNum", False) <> 0 Then
                SBOTools.SetStatusBarMessage(AppName & " : Création de l'index @IXVINOR_DocOuverts.ixDocNum impossible. Performances réduites. " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If
        End If

        Return BoolRet

    End Function
#End Region

#Region "Method Open/Close"

    ''' <summary>
    ''' Starts as True. Setting either Action property recomputes it, so after Init it is False only
    ''' when both actions are Ignore.
    ''' </summary>
    Private Shared _Enabled As Boolean = True
    Public Shared Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts one row for a document opened by the current process. Under B1H it only writes a
    ''' level 1 log entry and inserts nothing.
    ''' </summary>
    Public Shared Sub WriteOpen(pAppName As String, pSeries As Long, pDocNum As Long)
        If Enabled Then
            If SBOTools.IsB1HVersion Then
                SBOTools.AddLog("B1H not supported by clsDocMonitor.WriteOpen", 1)
            Else
                ' Inside one transaction, the next Code is the largest numeric Code plus one. The
                ' updlock and holdlock hints make a concurrent writer wait, so two writers cannot
                ' read the same maximum. Every existing Code must cast to int. The stuff call
                ' left-pads to eight digits; for example, a maximum of 41 gives "42", and
                ' replacing 2 characters at position 7 of "00000000" yields "00000042". The host,
                ' process id and Windows user written here are what ClearForProcess and
                ' ClearInexistantProcess match later. FirstSeen and LastSeen both start at the
                ' client's current time.
                Dim ReqSql As String = "begin tran" & vbCrLf &
                                        "declare @NextCode as varchar(8) ;" & vbCrLf &
                                        "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) " & "FROM [@IXVINOR_DocOuverts] with (updlock, holdlock) ; " & vbCrLf &
                                        "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbCrLf &
                                        "insert into [@IXVINOR_DocOuverts] (Code,Name, U_AppName, U_HostName," &
                                        "U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum, U_FirstSeen, U_LastSeen) VALUES (@NextCode, @NextCode" &
                                        ", '" & Objets.StrClean(pAppName, False) &
                                        "', '" & Objets.StrClean(System.Environment.MachineName, False) &
                                        "', '" & System.Diagnostics.Process.GetCurrentProcess().Id.ToString() &
                                        "', '" & Objets.StrClean(System.Environment.UserName, False) &
                                        "', '" & Objets.StrClean(SBOcomp.UserName, False) &
                                        "', '" & pSeries.ToString() &
                                        "', '" & pDocNum.ToString() &
                                        "', '" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) &
                                        "', '" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) &
                                        "' ) ;" & vbCrLf &
                                        "commit"
                ' The DI Recordset is released straight away because the statement returns nothing
                ' that is read.
                If UseADOcnx Then
                    ADOcnx.Execute(ReqSql)
                Else
                    Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRs.DoQuery(ReqSql)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves LastSeen to the current client time on matching rows, so that they stay inside the
    ''' freshness window of GetOpenState and ClearOlderThan. An empty pAppName or any negative
    ''' pSeries removes that filter. For example, pSeries -1 with pAppName "" touches every row with
    ''' that DocNum, on every host and process.
    ''' </summary>
    Public Shared Sub WriteUpdate(pAppName As String, pSeries As Long, pDocNum As Long)
        If Enabled Then
            Dim ReqSql As String = "UPDATE ""@IXVINOR_DOCOUVERTS"" SET ""U_LastSeen""='" & Objets.StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), False) & "'" &
                                   " WHERE ""U_DocNum""='" & pDocNum.ToString() & "'"
            If pAppName <> "" Then
                ReqSql = ReqSql & " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
            End If
            If pSeries >= 0 Then
                ReqSql = ReqSql & " AND ""U_Series""='" & pSeries.ToString() & "'"
            End If

            If UseADOcnx Then
                ADOcnx.Execute(ReqSql)
            Else
                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRs.DoQuery(ReqSql)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes the rows for a document. The series filter is skipped only when pSeries is exactly
    ''' -1, while WriteUpdate skips it for any negative value. For example, WriteClose(-1, 123)
    ''' removes every row for DocNum 123, whatever the series, application or host.
    ''' </summary>
    Public Shared Sub WriteClose(pSeries As Long, pDocNum As Long, Optional pAppName As String = "")
        If Enabled Then
            Dim ReqSql As String =
                                   "DELETE FROM ""@IXVINOR_DOCOUVERTS""" &
                                   " WHERE ""U_DocNum""='" & pDocNum.ToString() & "'"
            If pSeries <> -1 Then
                ReqSql = ReqSql & " AND ""U_Series""='" & pSeries.ToString() & "'"
            End If
            If pAppName <> "" Then
                ReqSql = ReqSql & " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
            End If

            If UseADOcnx Then
                ADOcnx.Execute(ReqSql)
            Else
                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRs.DoQuery(ReqSql)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes every row carrying this process ID on this workstation. An empty pOnlyAppName matches all applications.
    ''' </summary>
    Public Shared Sub ClearForProcess(pID As Long, Optional pOnlyAppName As String = "")
        If Enabled Then
            ' Rows are matched on both process id and machine name, because a process id
            ' identifies a process only within one host.
            Dim ReqSql As String = "DELETE FROM ""@IXVINOR_DOCOUVERTS"" WHERE ""U_ProcessID""='" & pID.ToString() & "'" &
                                   " AND ""U_HostName""='" & Objets.StrClean(System.Environment.MachineName, False) & "'"
            If pOnlyAppName <> "" Then
                ReqSql = ReqSql & " AND ""U_AppName""='" & Objets.StrClean(pOnlyAppName, False) & "'"
            End If

            ' The connection mode and the full statement are logged at level 6, which helps trace
            ' deletions that seem to have no effect.
            SBOTools.AddLog("clsDocMonitor.ClearForProcess - UseADOcnx : " & UseADOcnx.ToString(), 6)
            SBOTools.AddLog("clsDocMonitor.ClearForProcess - ReqSql : " & ReqSql, 6)

            If UseADOcnx Then
                ADOcnx.Execute(ReqSql)
            Else
                ' Only the DI path catches exceptions, logging them at level 1. On the ADO path an
                ' error reaches the caller.
                Try
                    If SBOcomp Is Nothing Then SBOcomp = SBOTools.SBOcomp

                    Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRs.DoQuery(ReqSql)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                Catch ex As Exception
                    SBOTools.AddLog("clsDocMonitor.ClearForProcess : " & ex.Message, 1)
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Removes the rows written by the running process, optionally only those of one application,
    ''' by passing its own process id to ClearForProcess.
    ''' </summary>
    Public Shared Sub ClearForMyProcess(Optional pOnlyAppName As String = "")
        If Enabled Then
            Dim pProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
            If pProcess IsNot Nothing Then
                SBOTools.AddLog("clsDocMonitor.ClearForMyProcess - pProcess.Id : " & pProcess.Id.ToString, 6)
                SBOTools.AddLog("clsDocMonitor.ClearForMyProcess - pOnlyAppName : " & pOnlyAppName, 6)
                ClearForProcess(pProcess.Id, pOnlyAppName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the process ids recorded by this host and Windows user, then deletes all rows of each
    ''' id whose process is no longer running here. It removes them for every application. Init
    ''' calls it at startup. When an id appears on several rows, ClearForProcess runs again for each
    ''' one, and the later deletes simply match nothing.
    ''' </summary>
    Public Shared Sub ClearInexistantProcess()
        If Enabled Then
            Dim ReqSql As String = "SELECT ""U_ProcessID"" FROM ""@IXVINOR_DOCOUVERTS""" &
                                   " WHERE ""U_HostName""='" & Objets.StrClean(System.Environment.MachineName, False) & "'" &
                                   " AND ""U_LoginWin""='" & Objets.StrClean(System.Environment.UserName, False) & "'"
            If UseADOcnx Then
                Dim oRs As New ADODB.Recordset()
                oRs.Open(ReqSql, ADOcnx)
                While Not oRs.EOF
                    ' ProcessID is stored as text, so this depends on implicit conversion to Long.
                    ' A non-numeric value would throw here.
                    Dim pID As Long = oRs.Fields(0).Value
                    Dim pProcess As System.Diagnostics.Process = Nothing
                    ' GetProcessById throws when no process has that id. The exception is
                    ' swallowed, leaving pProcess as Nothing, which the next test treats as dead.
                    Try
                        pProcess = System.Diagnostics.Process.GetProcessById(pID)
                    Catch ex As Exception
                    End Try
                    ' HasExited covers a process that can still be obtained but has already
                    ' finished.
                    If pProcess Is Nothing OrElse pProcess.HasExited Then
                        ClearForProcess(pID)
                    End If
                    oRs.MoveNext()
                End While
                oRs.Close()
            Else
                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRs.DoQuery(ReqSql)
                While Not oRs.EoF
                    Dim pID As Long = oRs.Fields.Item(0).Value
                    Dim pProcess As System.Diagnostics.Process = Nothing
                    Try
                        pProcess = System.Diagnostics.Process.GetProcessById(pID)
                    Catch ex As Exception
                    End Try
                    If pProcess Is Nothing OrElse pProcess.HasExited Then
                        ClearForProcess(pID)
                    End If
                    oRs.MoveNext()
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes rows of every host and application whose LastSeen is more than pSeconds old,
    ''' measured against the database server's clock. For example, with pSeconds 300, a LastSeen of
    ''' 10:00:00 and a server time of 10:05:01, DATEDIFF gives 301, which is greater than 300, so
    ''' the row goes. LastSeen is written from the client's clock, so a skew between the two clocks
    ''' shifts the window. Under B1H it only logs.
    ''' </summary>
    Public Shared Sub ClearOlderThan(pSeconds As Long)
        If Enabled Then
            If SBOTools.IsB1HVersion Then
                SBOTools.AddLog("B1H not supported by clsDocMonitor.ClearOlderThan", 1)
            Else
                Dim ReqSql As String =
                                       "DELETE FROM ""@IXVINOR_DocOuverts""" &
                                       " WHERE DATEDIFF(s,U_LastSeen,GetDate())>" & pSeconds.ToString()

                If UseADOcnx Then
                    ADOcnx.Execute(ReqSql)
                Else
                    Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRs.DoQuery(ReqSql)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Catches every error so that no exception leaves the timer event. The error goes to the
    ''' status bar, and to a message box if the status bar call itself fails.
    ''' </summary>
    Private Shared Sub Timer_Tick(sender As Object, e As EventArgs) Handles TimerAutoActu.Tick
        If Enabled Then
            Try
                If SBOapp IsNot Nothing Then
                    AutoActu()
                End If
            Catch ex As Exception
                Try
                    SBOTools.StatusBarSetText("clsDocMonitor : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Catch ex2 As Exception
                    MsgBox("clsDocMonitor : " & ex.Message & ex.StackTrace & "; " & ex2.Message & ex2.StackTrace)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A positive pSeconds sets the interval and starts the timer; for example, 30 gives 30000 ms.
    ''' Zero or less stops it but keeps the previous Interval. Init's default of -1 still creates a
    ''' stopped timer, and GetOpenState then still reads its Interval. pSeconds * 1000 is Integer
    ''' arithmetic and overflows above 2147483 seconds.
    ''' </summary>
    Public Shared Sub SetTimerAutoActu(pSeconds As Integer)
        If Enabled Then
            If TimerAutoActu Is Nothing Then TimerAutoActu = New Timer
            If pSeconds > 0 Then
                TimerAutoActu.Interval = pSeconds * 1000
            End If
            TimerAutoActu.Enabled = (pSeconds > 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns "" when the document is not open, when monitoring is disabled or under B1H.
    ''' Otherwise it returns a message built from the first matching row. pAppName keeps only one
    ''' application and pNotAppName excludes one, and both may be used together. For the age limit,
    ''' a pSecondsMax of 0 or more is used as given. Otherwise the timer interval is used when
    ''' pGetSecondsMaxFromTimer is True and the timer exists; if neither applies, there is no age
    ''' filter at all.
    ''' </summary>
    Public Shared Function GetOpenState(pSeries As Long, pDocNum As String, Optional pSecondsMax As Long = -1, Optional pGetSecondsMaxFromTimer As Boolean = True, Optional pAppName As String = "", Optional pNotAppName As String = "") As String
        If Enabled Then
            If SBOTools.IsB1HVersion Then
                SBOTools.AddLog("B1H not supported by clsDocMonitor.GetOpenState", 1)
                Return ""
            Else
                Dim ReqSql As String =
                                       "SELECT * FROM ""@IXVINOR_DocOuverts""" &
                                       " WHERE ""U_Series""=" & pSeries.ToString() &
                                       " AND ""U_DocNum""='" & Objets.StrClean(pDocNum.ToString(), False) & "'"
                If pAppName <> "" Then
                    ReqSql = ReqSql & " AND ""U_AppName""='" & Objets.StrClean(pAppName, False) & "'"
                End If
                If pNotAppName <> "" Then
                    ReqSql = ReqSql & " AND ""U_AppName""<>'" & Objets.StrClean(pNotAppName, False) & "'"
                End If

                If pSecondsMax > -1 Then
                    ReqSql = ReqSql & " AND DATEDIFF(s,U_LastSeen,GetDate())<" & pSecondsMax.ToString()
                ElseIf pGetSecondsMaxFromTimer AndAlso TimerAutoActu IsNot Nothing Then
                    ' Interval / 1000 is a Double division. For example, an Interval of 60000
                    ' gives "60", so only rows refreshed less than 60 seconds ago count as open.
                    ReqSql = ReqSql & " AND DATEDIFF(s,U_LastSeen,GetDate())<" & (TimerAutoActu.Interval / 1000).ToString()
                End If

                If UseADOcnx Then
                    Dim oRs As New ADODB.Recordset()
                    oRs.Open(ReqSql, ADOcnx)
                    Try
                        ' Only the first row is read, and without an ORDER BY which row comes
                        ' first is not defined.
                        If oRs.EOF Then
                            Return ""
                        Else
                            Return "Ce document est déjà ouvert par '" + oRs.Fields("U_LoginWin").Value +
                               "' dans " + oRs.Fields("U_AppName").Value +
                               " avec le login '" + oRs.Fields("U_LoginSBO").Value +
                               "' sur le poste '" + oRs.Fields("U_HostName").Value + "'"
                        End If
                    Finally
                        ' The Finally block closes the recordset even when the method has already
                        ' returned.
                        oRs.Close()
                    End Try
                Else
                    If SBOcomp Is Nothing Then SBOcomp = SBOTools.SBOcomp
                    Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRs.DoQuery(ReqSql)
                    Try
                        If oRs.EoF Then
                            Return ""
                        Else
                            Return "Ce document est déjà ouvert par '" + oRs.Fields.Item("U_LoginWin").Value +
                               "' dans " + oRs.Fields.Item("U_AppName").Value +
                               " avec le login '" + oRs.Fields.Item("U_LoginSBO").Value +
                               "' sur le poste '" + oRs.Fields.Item("U_HostName").Value + "'"
                        End If
                    Finally
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                    End Try
                End If
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The order matters. The application and company are resolved first; then the ADO connection;
    ''' then CheckInstall, only for the user "manager" and unless pNotCheckInstall is set; then the
    ''' two actions, which recompute Enabled; and only then the timer and the purge of dead
    ''' processes. SetTimerAutoActu and ClearInexistantProcess both check Enabled, so when both
    ''' actions are Ignore they do nothing.
    ''' </summary>
    Public Shared Sub Init(Optional pSBOApp As SAPbouiCOM.Application = Nothing, Optional pActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore, Optional pActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Bloque, Optional pTimerAutoActu As Integer = -1, Optional pNotCheckInstall As Boolean = False, Optional pADOcnx As ADODB.Connection = Nothing)
        SBOTools.AddLog("clsDocMonitor.Init - Start", 4)

        SBOapp = pSBOApp
        If SBOapp Is Nothing Then SBOapp = SBOTools.SBOapp
        ' The company is taken only when none is stored, so a second Init with another application
        ' keeps the earlier company.
        If SBOcomp Is Nothing Then
            If SBOapp IsNot Nothing Then
                SBOcomp = SBOapp.Company.GetDICompany
            Else
                SBOcomp = SBOTools.SBOcomp
            End If
        End If

        ' Passing Nothing leaves any earlier connection and UseADOcnx as they were.
        If pADOcnx IsNot Nothing Then
            ADOcnx = pADOcnx
            UseADOcnx = True
        End If

        ' SBOcomp must be resolved by this point, because reading UserName on Nothing throws.
        If Not pNotCheckInstall AndAlso SBOcomp.UserName = "manager" Then CheckInstall()
        ActionOuvertureSAP_DevisDejaOuvertDansSAP = pActionOuvertureSAP_DevisDejaOuvertDansSAP
        ActionOuvertureSAP_DevisDejaOuvertDansAutre = pActionOuvertureSAP_DevisDejaOuvertDansAutre
        SetTimerAutoActu(pTimerAutoActu)

        ClearInexistantProcess()

        SBOTools.AddLog("clsDocMonitor.Init - Done", 4)
    End Sub

    ''' <summary>
    ''' Typed as Object but stored as en_TypeAction, so the assigned value is converted on
    ''' assignment. Each set recomputes _Enabled from both actions, which overrides any earlier
    ''' direct assignment to Enabled. For example, Ignore here with Bloque in the other property
    ''' gives True; Ignore in both gives False.
    ''' </summary>
    Public Shared Property ActionOuvertureSAP_DevisDejaOuvertDansSAP As Object
        Get
            Return _ActionOuvertureSAP_DevisDejaOuvertDansSAP
        End Get
        Set(value As Object)
            _ActionOuvertureSAP_DevisDejaOuvertDansSAP = value
            _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore) OrElse (_ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Ignore. The initializer of _Enabled does not consult it, so before any Action
    ''' property is set Enabled is still True.
    ''' </summary>
    Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore

    ''' <summary>
    ''' Mirrors the property above: a set recomputes _Enabled from this action and the other one.
    ''' </summary>
    Public Shared Property ActionOuvertureSAP_DevisDejaOuvertDansAutre As Object
        Get
            Return _ActionOuvertureSAP_DevisDejaOuvertDansAutre
        End Get
        Set(value As Object)
            _ActionOuvertureSAP_DevisDejaOuvertDansAutre = value
            _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansAutre <> en_TypeAction.Ignore) OrElse (_ActionOuvertureSAP_DevisDejaOuvertDansSAP <> en_TypeAction.Ignore)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Ignore, while Init's default for this action is Bloque, so a plain Init call
    ''' enables monitoring.
    ''' </summary>
    Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Ignore

#End Region

End Class
