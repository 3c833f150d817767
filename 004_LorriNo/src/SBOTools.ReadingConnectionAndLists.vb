' Stores the settings for a direct read connection to the HANA database, keyed by application
' name, and turns them into an ODBC connection string, an open ADODB connection or a SQL Server
' linked server; it also fills WinForms lists from company tables. DefineReadingCon writes the
' settings row. GetReadingCnxString, GetReadingCnx and CreateHanaLinkedServer each read that row
' back by Name and decrypt the password with a key built from pAppname, so a row is only usable
' under the same name it was saved with. Business-object calls go through the shared SBOcomp
' company object, which must already be connected. Each list loader fills its control only while
' it is empty, so repeated calls add no duplicates.
Imports sbo.itf.errors
Imports sbo.itf
Imports mshtml
Imports System.IO
Imports System.Threading
Imports LorriNo.SBOConnector
Imports ADODB
Imports IXVINOR_ClassLib

Partial Public Class SBOTools

#Region "Gestion Connexion Driect"
    ''' <summary>
    ''' Opens the settings dialog for pAppname, filled from the saved row if one exists, and saves
    ''' the edited values when the user confirms. Returns True only when the user confirms with OK;
    ''' cancelling leaves the stored row untouched.
    ''' </summary>
    Public Shared Function DefineReadingCon(ByVal pAppname As String) As Boolean
        Dim frmRead As New frmReadingParams
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The same pAppname plus fixed suffix is hashed in every reader of this table, so StrCrypt
        ' here and StrDecrypt elsewhere share one key.
        Dim ObjMD5 = Objets.MD5(pAppname & "K¨.", False)
        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname, False) & "'")
        If Not rs.EoF Then
            frmRead.cReadingActive.Checked = rs.Fields.Item("U_Active").Value = "Y"
            frmRead.tSQLServer2.Text = rs.Fields.Item("U_Server").Value
            frmRead.tPort.Text = rs.Fields.Item("U_Port").Value
            frmRead.tSQLLogin2.Text = rs.Fields.Item("U_Login").Value
            frmRead.tSQLPassword2.Text = Objets.StrDecrypt(rs.Fields.Item("U_Password").Value, ObjMD5, False)
        Else
            ' When no row exists yet, defaults are read from the SBO-COMMON database. The port is
            ' built as '3' + instance number + '15', so instance "00" gives 30015 and instance
            ' "02" gives 30215.
            rs.DoQuery("SELECT CAST(hana_host AS VARCHAR(200))Host,'3'+CAST(instance AS VARCHAR(2))+'15' Port FROM  " & Chr(13) & Chr(10) &
                       "(SELECT ParamValue as 'hana_host' FROM [SBO-COMMON]..SLSP T0  " & Chr(13) & Chr(10) &
                       "   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='host')v1  " & Chr(13) & Chr(10) &
                       ", " & Chr(13) & Chr(10) &
                       "(SELECT ParamValue as 'instance' FROM [SBO-COMMON]..SLSP T0 " & Chr(13) & Chr(10) &
                       "   INNER JOIN [SBO-COMMON]..SLSPP T1 ON T1.CompID=T0.CompID AND T0.CompType='IMCEsrv' WHERE ParamKey='inst')v2")
            ' If either parameter is absent, the cross join yields no rows and the dialog opens
            ' with empty fields.
            If Not rs.EoF Then
                frmRead.tSQLServer2.Text = rs.Fields.Item("Host").Value
                frmRead.tPort.Text = rs.Fields.Item("Port").Value
                ' Only the login gets a fixed default; the password is always left for the user to
                ' type.
                frmRead.tSQLLogin2.Text = "SYSTEM"
            End If
        End If
        frmRead.TopMost = True
        If frmRead.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Delete followed by insert acts as an upsert. Code and Name both take the cleaned
            ' application name, so there is at most one row per name.
            rs.DoQuery("Delete from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname, False) & "'")
            rs.DoQuery("Insert into [@IXVINOR_SBO_READPARAMS] (Code, Name, U_Active, U_Server, U_Port , " &
                                        " U_Login, U_Password) " &
                                        "values ('" & Objets.StrClean(pAppname, False) & "','" & Objets.StrClean(pAppname, False) & "','" & IIf(frmRead.cReadingActive.Checked, "Y", "N") & "','" &
                 Objets.StrClean(frmRead.tSQLServer2.Text, False) & "','" & Objets.StrClean(frmRead.tPort.Text, False) & "','" &
                Objets.StrClean(frmRead.tSQLLogin2.Text, False) & "','" & Objets.StrClean(Objets.StrCrypt(frmRead.tSQLPassword2.Text, ObjMD5), False) & "')")

            frmRead.Dispose()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            Return True
        End If
        frmRead.Dispose()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        Return False
    End Function

    ''' <summary>
    ''' Builds a HANA ODBC string from the saved row, always with the 32-bit driver name, and
    ''' targets the current company database. Returns Nothing when no row exists for pAppname. The
    ''' Active flag is not checked here.
    ''' </summary>
    Public Shared Function GetReadingCnxString(ByVal pAppname As String) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim ObjMD5 = Objets.MD5(pAppname & "K¨.", False)
        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname, False) & "'")
        If Not rs.EoF Then
            Return "DRIVER={HDBODBC32};UID=" & rs.Fields.Item("U_Login").Value &
                    ";PWD=" & Objets.StrDecrypt(rs.Fields.Item("U_Password").Value, ObjMD5, False) &
                    ";SERVERNODE=" & rs.Fields.Item("U_Server").Value & ":" & rs.Fields.Item("U_Port").Value &
                    ";DATABASE=" & SBOcomp.CompanyDB
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an open ADODB connection, or Nothing when there is no row, when U_Active is "N", or
    ''' when opening fails. Any value other than "N" counts as active.
    ''' </summary>
    Public Shared Function GetReadingCnx(ByVal pAppname As String) As ADODB.Connection
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim ObjMD5 = Objets.MD5(pAppname & "K¨.", False)
        rs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname, False) & "'")
        If Not rs.EoF Then
            If rs.Fields.Item("U_Active").Value = "N" Then Return Nothing
            Dim Adocn = New ADODB.Connection
            Try
                ' This queries the settings table a second time through GetReadingCnxString, so
                ' both reads must find the same row.
                Dim strCnx = GetReadingCnxString(pAppname)
                ' A client-side cursor lets recordsets from this connection be traversed after
                ' fetching, independently of the server cursor.
                Adocn.CursorLocation = CursorLocationEnum.adUseClient
                Adocn.ConnectionString = strCnx
                Adocn.Open()
                ' Setting the schema to the company database lets callers use unqualified table
                ' names on the returned connection.
                Adocn.Execute("SET SCHEMA """ & SBOcomp.CompanyDB & """")
                Return Adocn
            Catch ex As Exception
                If Adocn.State <> ObjectStateEnum.adStateClosed Then Adocn.Close()
                ' Callers get Nothing both for inactive settings and for a failed open, so they
                ' cannot tell the two apart; the cause is shown in the status bar.
                SBOTools.SetStatusBarMessage("SBOTools : GetReadingCnx : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Creates a linked server named LinkedServerName on the SQL Server behind Adocn, pointing at
    ''' HANA with the saved credentials. Nothing is done if a server with that name already exists.
    ''' An exception is thrown when pAppname has no settings row.
    ''' </summary>
    Public Shared Sub CreateHanaLinkedServer(ByVal pAppname As String, ByVal Adocn As ADODB.Connection, ByVal LinkedServerName As String)
        Dim rs = Adocn.Execute("SELECT * FROM master..sysservers where srvname = '" & Objets.StrClean(LinkedServerName, False) & "'")
        If rs.EOF Then
            'voir si ntcal ou 64bit
            Dim rsVersion = Adocn.Execute("SELECT SERVERPROPERTY('Edition')")
            Dim rs2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim ObjMD5 = Objets.MD5(pAppname & "K¨.", False)
            rs2.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & Objets.StrClean(pAppname, False) & "'")
            If Not rs2.EoF Then
                ' The driver name is chosen by the server's edition string: one containing
                ' "64-bit" gets HDBODBC, anything else gets HDBODBC32.
                If rsVersion.Fields.Item(0).Value.ToString.Contains("64-bit") Then
                    Adocn.Execute("EXEC master.dbo.sp_addlinkedserver @server = N'" & Objets.StrClean(LinkedServerName, False) & "', @srvproduct=N'" & Objets.StrClean(LinkedServerName, False) & "', @provider=N'MSDASQL', @provstr=N'DRIVER={HDBODBC};UID=" & Objets.StrClean(rs2.Fields.Item("U_Login").Value.ToString, False) & ";PWD=" & Objets.StrClean(Objets.StrDecrypt(rs2.Fields.Item("U_Password").Value.ToString, ObjMD5, False), False) & ";SERVERNODE= " & Replace(rs2.Fields.Item("U_Server").Value.ToString, "'", "''") & ":" & Replace(rs2.Fields.Item("U_Port").Value.ToString, "'", "''") & ";DATABASE=" & Objets.StrClean(SBOcomp.CompanyDB, False) & "'")
                Else
                    Adocn.Execute("EXEC master.dbo.sp_addlinkedserver @server = N'" & Objets.StrClean(LinkedServerName, False) & "', @srvproduct=N'" & Objets.StrClean(LinkedServerName, False) & "', @provider=N'MSDASQL', @provstr=N'DRIVER={HDBODBC32};UID=" & Objets.StrClean(rs2.Fields.Item("U_Login").Value.ToString, False) & ";PWD=" & Objets.StrClean(Objets.StrDecrypt(rs2.Fields.Item("U_Password").Value.ToString, ObjMD5, False), False) & ";SERVERNODE= " & Replace(rs2.Fields.Item("U_Server").Value.ToString, "'", "''") & ":" & Replace(rs2.Fields.Item("U_Port").Value.ToString, "'", "''") & ";DATABASE=" & Objets.StrClean(SBOcomp.CompanyDB, False) & "'")
                End If
                ' sp_addlinkedserver must run first, because the login mapping and every
                ' sp_serveroption call below refer to the server by name. With @locallogin NULL,
                ' every local login maps to the saved remote user.
                Adocn.Execute("EXEC master.dbo.sp_addlinkedsrvlogin @rmtsrvname=N'" & Objets.StrClean(LinkedServerName, False) & "',@useself=N'False',@locallogin=NULL,@rmtuser=N'" & Objets.StrClean(rs2.Fields.Item("U_Login").Value.ToString, False) & "',@rmtpassword='" & Objets.StrClean(Objets.StrDecrypt(rs2.Fields.Item("U_Password").Value.ToString, ObjMD5, False), False) & "'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'collation compatible', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'data access', @optvalue=N'true'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'dist', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'pub', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'rpc', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'rpc out', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'sub', @optvalue=N'false'")
                ' A value of 0 for both connect timeout and query timeout means the server-wide
                ' defaults apply.
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'connect timeout', @optvalue=N'0'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'collation name', @optvalue=null")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'lazy schema validation', @optvalue=N'false'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'query timeout', @optvalue=N'0'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'use remote collation', @optvalue=N'true'")
                Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & Objets.StrClean(LinkedServerName, False) & "', @optname=N'remote proc transaction promotion', @optvalue=N'true'")
            Else
                Throw New Exception("Paramètres insuffisants")
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Adds the BoDataServerTypes names without their four-character prefix, keeping the MSSQL
    ''' names, the HANA names, or both, according to pSuppServType. For example, dst_HANADB appears
    ''' as "HANADB". Does nothing if the combo already has items.
    ''' </summary>
    Public Shared Sub CBLoadServerType(ByVal pCB As ComboBox, Optional ByVal pSuppServType As SupportedServerType = SupportedServerType.MSSQL)
        If pCB.Items.Count = 0 Then
            For Each lst As String In [Enum].GetNames(GetType(SAPbobsCOM.BoDataServerTypes))
                If (lst.Contains("MSSQL") And (pSuppServType = SupportedServerType.MSSQL Or pSuppServType = SupportedServerType.MSSQL_AND_HANA)) Or (lst.Contains("HANA") And (pSuppServType = SupportedServerType.HANA Or pSuppServType = SupportedServerType.MSSQL_AND_HANA)) Then
                    pCB.Items.Add(lst.Substring(4))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists warehouse names only, not codes, all unchecked. Callers that need the code must map it
    ''' back from the name.
    ''' </summary>
    Public Shared Sub CLBLoadStores(ByVal pCLB As System.Windows.Forms.CheckedListBox)
        If pCLB.Items.Count = 0 Then
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim strSQL = "SELECT ""WhsCode"", ""WhsName"" FROM ""OWHS"""

            rs.DoQuery(strSQL)

            While Not rs.EoF
                pCLB.Items.Add(rs.Fields.Item("WhsName").Value.ToString, False)
                rs.MoveNext()
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        End If
    End Sub

    ''' <summary>
    ''' Lists the descriptions of user-defined fields registered in CUFD for table idTable. Single
    ''' quotes in idTable are doubled before being placed in the literal. Errors are reported in the
    ''' status bar instead of being thrown.
    ''' </summary>
    Public Shared Sub CLBLoadZU(ByVal pCLB As System.Windows.Forms.CheckedListBox, ByVal idTable As String)
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            If pCLB.Items.Count = 0 Then
                Dim strSQL = "SELECT ""Descr"" FROM ""CUFD"" TZU WHERE TZU.""TableID"" = '" & Replace(idTable, "'", "''") & "'"

                rs.DoQuery(strSQL)

                While Not rs.EoF
                    pCLB.Items.Add(rs.Fields.Item("Descr").Value.ToString, False)
                    rs.MoveNext()
                End While
            End If
            ' The recordset is released on both the normal and the error path, including when the
            ' list was already filled and no query ran.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)

        Catch ex As Exception
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            SBOTools.SetStatusBarMessage("SBOTools : CLBLoadZU : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the combo with price list names in query order, and only when it is empty.
    ''' </summary>
    Public Shared Sub CBLoadListePrix(ByVal pCB As System.Windows.Forms.ComboBox)
        If pCB.Items.Count = 0 Then
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim strSQL = "SELECT ""ListName"" FROM ""OPLN"""

            rs.DoQuery(strSQL)

            While Not rs.EoF
                pCB.Items.Add(rs.Fields.Item("ListName").Value.ToString)
                rs.MoveNext()
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        End If
    End Sub

    ''' <summary>
    ''' Inverse of ServerType2Str: restores the "dst_" prefix before parsing. An unknown name makes
    ''' Enum.Parse throw ArgumentException.
    ''' </summary>
    Public Shared Function Str2ServerType(ByVal pStr As String) As SAPbobsCOM.BoDataServerTypes
        Return [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), "dst_" & pStr)
    End Function

    Public Shared Function ServerType2Str(ByVal pType As SAPbobsCOM.BoDataServerTypes) As String
        Return [Enum].GetName(GetType(SAPbobsCOM.BoDataServerTypes), pType).Substring(4)
    End Function

    ''' <summary>
    ''' Maps each SAPbobsCOM.BoObjectTypes value, as a string, to a display name read from an
    ''' embedded file of "key;name" lines. Keys in the file that match no enum value are added
    ''' afterwards. Any failure is rethrown with the original message and stack trace.
    ''' </summary>
    Public Shared Function GetObjectTypeList() As Hashtable
        Dim outHasT As New Hashtable
        Try
            Dim myHasT As Hashtable = New Hashtable
            Dim myRead As StreamReader = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
            Dim mystrline As String = myRead.ReadLine
            ' The first line of the file is skipped as a header.
            mystrline = myRead.ReadLine
            ' The loop stops at the first empty line, and also at end of file, because VB compares
            ' a Nothing string as equal to "". A line without ";" or a repeated key raises an
            ' error that ends the whole call.
            While mystrline <> ""
                myHasT.Add(mystrline.Split(";")(0), mystrline.Split(";")(1))
                mystrline = myRead.ReadLine
            End While
            myRead.Close()

            Dim oSAPObjType As Type
            ' The type is loaded by name from the Interop.SAPbobsCOM assembly, ignoring case. If
            ' that assembly cannot be found, GetValues fails and the outer handler reports it.
            oSAPObjType = Type.GetType("SAPbobsCOM.BoObjectTypes,Interop.SAPbobsCOM", False, True)
            Dim objType As String = "-1"
            Dim objName As String = ""
            For i As Integer = 0 To [Enum].GetValues(oSAPObjType).Length - 1
                objType = [Enum].GetValues(oSAPObjType)(i)
                Try
                    ' A value missing from the file makes Item return Nothing, so ToString throws.
                    ' The handler records an empty name and a short status message, then carries
                    ' on with the next value.
                    objName = myHasT.Item(objType).ToString
                Catch ex As Exception
                    objName = ""
                    SetStatusBarMessage("ObjType " & objType & " est manquant dans le fichier resObjectTypesNames.txt", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                End Try
                outHasT.Add(objType, objName)
            Next
            'Récupération des tables utilisateurs
            For Each cle As String In myHasT.Keys
                ' Only keys not already present are added, which keeps Add from throwing on keys
                ' that came from the enum.
                If outHasT.Item(cle) Is Nothing Then outHasT.Add(cle, myHasT.Item(cle).ToString)
            Next
        Catch ex As Exception
            Throw New Exception("GetObjectTypeListe : " & ex.Message & vbCrLf & "StackTrace : " & ex.StackTrace)
        End Try
        Return outHasT
    End Function
End Class
