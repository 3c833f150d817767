' Loads and saves a list of external email addresses, each with three notification flags, for
' either a Windows Forms DataGridView or an SAPbouiCOM grid. It also opens the parameter database
' connection and substitutes placeholders in report strings and queries. LoadExternalEmail fills a
' grid from the ExternalEmails table and, when an export code of zero or more is given, overlays
' the flags stored in CRUsers for that export. SaveExternalEmail writes a DataGridView back by
' deleting and then reinserting each row. The parameterless GetAdocnParams reads stored settings
' and hands them to the overload that builds and opens the connection. The remaining functions
' replace "$[...]", "$date" and "$time" tokens, and the query variants wrap each value in single
' quotes.
Imports System.Windows.Forms


Partial Public Class B1CrystalBox_Tools

    ''' <summary>
    ''' Splits a hashtable key into two aliases for the same value. For example, the key
    ''' "0$$$Customer" lets both "$[0]" and "$[Customer]" be replaced by getStrViaParamsRPT and
    ''' getReqViaParamsRPT.
    ''' </summary>
    Public Const SeparatorHTKeyParamsRPT As String = "$$$"

    ''' <summary>
    ''' Charge les emails externes
    ''' </summary>
    ''' <param name="pExportCode"> si > -1 l'export fixe les emails externes a envoyer</param>
    Public Shared Sub LoadExternalEmail(ByVal pExportCode As Integer, ByVal pExternalEmail As Object, ByRef cnADO As ADODB.Connection, ByVal pFormManager As B1CrystalBox_Tools.enFormManager)
        ' pExternalEmail is late-bound: it is cast to a DataGridView or to an SAPbouiCOM.Grid
        ' depending on pFormManager. Any exception, including a wrong object type, is caught and
        ' shown in a message box instead of being raised.
        Try
            Dim rs As ADODB.Recordset = New ADODB.Recordset
            Dim rsDET As ADODB.Recordset = New ADODB.Recordset
            Select Case pFormManager
                Case B1CrystalBox_Tools.enFormManager.Win
                    Dim dg As System.Windows.Forms.DataGridView = pExternalEmail
                    ' Columns are used by position: 0 holds the email and 1 to 3 hold the three
                    ' flags. The grid is rebuilt from scratch on every call.
                    dg.Rows.Clear()

                    rs.Open("SELECT * FROM ""ExternalEmails""", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    While rs.EOF = False
                        Dim i As Integer = dg.Rows.Add
                        dg.Rows.Item(i).Cells(0).Value = rs.Fields("Email").Value
                        dg.Rows.Item(i).Cells(1).Value = False
                        dg.Rows.Item(i).Cells(2).Value = False
                        dg.Rows.Item(i).Cells(3).Value = False
                        rs.MoveNext()
                    End While
                    rs.Close()

                    ' Merges export-specific recipients into the list. Only CRUsers rows with a
                    ' null UserSAP are used, so rows tied to a user account are left out. An
                    ' address already in the grid has its flags overwritten, and a new address is
                    ' appended, so this branch can show emails that are not in ExternalEmails.
                    If pExportCode > -1 Then
                        Dim dt As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(AdocnParams, "SELECT u.* FROM ""CRUsers"" u " _
                        & "INNER JOIN ""CRExports"" e ON e.""Code"" = u.""CRExportCode"" AND e.""Code"" = " + pExportCode.ToString + " " _
                        & "AND u.""UserSAP"" IS NULL", "")
                        For Each dr As DataRow In dt.Rows
                            Dim Rowfind As Boolean = False
                            ' Counts the rows passed before a match, so after the loop it is the
                            ' index of the matching row. It is used only when Rowfind is True.
                            Dim iRowFind As Integer = 0
                            For Each Row As DataGridViewRow In dg.Rows
                                If Row.Cells(0).Value = dr("E_Mail") Then
                                    Rowfind = True
                                    Exit For
                                Else
                                    iRowFind = iRowFind + 1
                                End If
                            Next Row
                            If Rowfind = False Then
                                Dim i As Integer = dg.Rows.Add
                                dg.Rows.Item(i).Cells(0).Value = dr("E_Mail")
                                ' On HANA the flags are compared with 1 to produce a Boolean for
                                ' the checkbox cells. Otherwise the stored value is put into the
                                ' cell unchanged.
                                If IsHanaParamsCon Then
                                    dg.Rows.Item(i).Cells(1).Value = (dr("NotifE_Mail") = 1)
                                    dg.Rows.Item(i).Cells(2).Value = (dr("NotifE_MailCC") = 1)
                                    dg.Rows.Item(i).Cells(3).Value = (dr("NotifE_MailCCi") = 1)
                                Else
                                    dg.Rows.Item(i).Cells(1).Value = dr("NotifE_Mail")
                                    dg.Rows.Item(i).Cells(2).Value = dr("NotifE_MailCC")
                                    dg.Rows.Item(i).Cells(3).Value = dr("NotifE_MailCCi")
                                End If
                            Else
                                If IsHanaParamsCon Then
                                    dg.Rows.Item(iRowFind).Cells(1).Value = (dr("NotifE_Mail") = 1)
                                    dg.Rows.Item(iRowFind).Cells(2).Value = (dr("NotifE_MailCC") = 1)
                                    dg.Rows.Item(iRowFind).Cells(3).Value = (dr("NotifE_MailCCi") = 1)
                                Else
                                    dg.Rows.Item(iRowFind).Cells(1).Value = dr("NotifE_Mail")
                                    dg.Rows.Item(iRowFind).Cells(2).Value = dr("NotifE_MailCC")
                                    dg.Rows.Item(iRowFind).Cells(3).Value = dr("NotifE_MailCCi")
                                End If
                            End If
                        Next dr
                    End If

                    rs = Nothing
                    rsDET = Nothing

                Case B1CrystalBox_Tools.enFormManager.SAP
                    Dim grid As SAPbouiCOM.Grid = pExternalEmail
                    grid.DataTable.Rows.Clear()
                    rs.Open("SELECT * FROM ""ExternalEmails""", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                    ' Builds one single-row SELECT per external email, joined with UNION ALL, so
                    ' the whole grid loads in one ExecuteQuery call. With two emails the text is
                    ' "SELECT 'a' AS "Email", 'N' AS ... UNION ALL SELECT 'b' AS ...". Unlike the
                    ' Windows branch, only addresses found in ExternalEmails appear here.
                    Dim ReqLoad As String = ""
                    While rs.EOF = False
                        If ReqLoad <> "" Then ReqLoad = ReqLoad & vbCrLf & "UNION ALL" & vbCrLf
                        ' Single quotes inside the address are doubled so it stays a valid SQL
                        ' string literal. For example, o'neil becomes 'o''neil'.
                        ReqLoad = ReqLoad + "SELECT '" + Replace(rs.Fields("Email").Value.ToString, "'", "''") + "' AS ""Email"", "

                        If pExportCode > -1 Then
                            ' Looks up the CRUsers row for this export and email. If none exists,
                            ' all three flags are written as 'N'. If one exists, each flag becomes
                            ' 'Y' or 'N' from CBool of the stored value.
                            rsDET.Open("SELECT * FROM ""CRUsers"" WHERE ""UserSAP"" IS NULL AND ""CRExportCode"" = " + pExportCode.ToString + " AND ""E_Mail"" = '" + Replace(rs.Fields("Email").Value.ToString, "'", "''") + "'", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                            If rsDET.EOF = True Then
                                ReqLoad = ReqLoad & "'N' AS ""Sélection"", 'N' AS ""SélectionCC"" , 'N' AS ""SélectionCCi"""
                            Else
                                If CBool(rsDET.Fields("NotifE_Mail").Value) Then
                                    ReqLoad = ReqLoad & "'Y' AS ""Sélection"","
                                Else
                                    ReqLoad = ReqLoad & "'N' AS ""Sélection"","
                                End If

                                If CBool(rsDET.Fields("NotifE_MailCC").Value) Then
                                    ReqLoad = ReqLoad & "'Y' AS ""SélectionCC"","
                                Else
                                    ReqLoad = ReqLoad & "'N' AS ""SélectionCC"","
                                End If

                                If CBool(rsDET.Fields("NotifE_MailCCi").Value) Then
                                    ReqLoad = ReqLoad & "'Y' AS ""SélectionCCi"""
                                Else
                                    ReqLoad = ReqLoad & "'N' AS ""SélectionCCi"""
                                End If
                            End If
                            rsDET.Close()
                        Else
                            ReqLoad = ReqLoad & "'N' AS ""Sélection"", 'N' AS ""SélectionCC"" , 'N' AS ""SélectionCCi"" "
                        End If

                        ' HANA requires a FROM clause on a SELECT, so each branch gets FROM DUMMY
                        ' there. Other servers accept the SELECT without one.
                        ReqLoad = ReqLoad + IIf(IsHanaParamsCon, " FROM DUMMY ", "")

                        rs.MoveNext()
                    End While
                    rs.Close()

                    Dim dtSBO As New LorriNo.SBOTools.UI.DataTable(grid.DataTable)
                    If ReqLoad <> "" Then
                        dtSBO.ExecuteQuery(ReqLoad, AdocnParams)
                    Else
                        ' With no external emails, a query that returns no rows (WHERE 1=2) still
                        ' creates the four columns. This is what lets the column setup that
                        ' follows find "Email" and the "Sélection" columns.
                        dtSBO.ExecuteQuery("SELECT 'Email' AS ""Email"", 'Sélection' AS ""Sélection"", 'SélectionCC' AS ""SélectionCC"", 'SélectionCCi' AS ""SélectionCCi"" " + IIf(IsHanaParamsCon, " FROM DUMMY ", "") + "WHERE 1=2", AdocnParams)
                    End If
                    grid.Columns.Item("Email").Editable = False
                    ' The flag columns carry 'Y'/'N' strings, which the checkbox column type
                    ' displays as ticked or unticked.
                    grid.Columns.Item("Sélection").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    grid.Columns.Item("SélectionCC").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    grid.Columns.Item("SélectionCCi").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    grid.AutoResizeColumns()
            End Select
        Catch ex As Exception
            ' The message text names InitExternalEmails, not LoadExternalEmail.
            MsgBox("InitExternalEmails (" + pFormManager.ToString + " : " + ex.Message + vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every connection setting from the "Planification" section, defaulting to MSSQL,
    ''' non-integrated security and login "sa". The password is stored encrypted and decrypted here.
    ''' An empty server name throws before any connection is attempted. Because both overloads wrap
    ''' errors with "CnxSQL : ", a failure while opening shows that prefix twice.
    ''' </summary>
    Private Shared Function GetAdocnParams(Optional ByVal ConnectOnlyServer As Boolean = False) As ADODB.Connection
        Try
            Dim CnxStr As String = IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLServer", "", Nothing)

            If CnxStr = "" Then
                Throw New Exception("Serveur de base de données non paramétré.")
            Else
                Return GetAdocnParams(CnxStr,
                                        LorriNo.SBOTools.Str2ServerType(IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "ServerType", "MSSQL", Nothing)),
                                        IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLShared", False, Nothing),
                                        IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLLogin", "sa", Nothing),
                                        IXVINOR_ClassLib.Objets.StrDecrypt(IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLPass", IXVINOR_ClassLib.Objets.StrCrypt("", B1CrystalBox_Tools.K), Nothing), B1CrystalBox_Tools.K, False),
                                        ConnectOnlyServer)
            End If
        Catch ex As Exception
            Throw New Exception("CnxSQL : " + ex.Message + vbCrLf & ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Builds a client-side ADO connection. Non-HANA servers use the sqloledb provider, set
    ''' property by property. HANA uses a connection string built by ADOTools. When
    ''' ConnectOnlyServer is True, no database or schema is selected, so the connection reaches only
    ''' the server.
    ''' </summary>
    Private Shared Function GetAdocnParams(ByVal ServerName As String, ByVal ServerType As Integer, ByVal UseTrusted As Boolean, ByVal login As String, ByVal Pass As String, ByVal ConnectOnlyServer As Boolean) As ADODB.Connection

        Try
            Dim cnParams As ADODB.Connection
            cnParams = New ADODB.Connection
            If ServerType <> IXVINOR_ClassLib.ADOTools.en_DataServerTypes.dst_HANADB Then
                cnParams.Provider = "sqloledb"
                cnParams.Properties("Data Source").Value = ServerName
                If Not ConnectOnlyServer Then
                    cnParams.Properties("Initial Catalog").Value = B1CrystalBox_Tools.DatabaseName
                End If
                ' In this branch integrated security is chosen by reading the SQLShared setting
                ' again, not from UseTrusted. The login and password are ignored when that setting
                ' is True.
                If IXVINOR_ClassLib.Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLShared", False, Nothing) Then
                    cnParams.Properties("Integrated Security").Value = "SSPI"
                Else
                    cnParams.Properties("User ID").Value = login
                    cnParams.Properties("Password").Value = Pass
                End If
            Else
                cnParams.ConnectionString = IXVINOR_ClassLib.ADOTools.GetConnectionStringFromParameters(ServerName, ServerType, login, Pass, UseTrusted, IIf(ConnectOnlyServer, Nothing, B1CrystalBox_Tools.DatabaseName))
            End If

            ' A client-side cursor is set before opening, so recordsets from this connection are
            ' built locally.
            cnParams.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' ADO measures ConnectionTimeout in seconds, so this allows up to fifteen minutes to
            ' connect.
            cnParams.ConnectionTimeout = 900
            cnParams.Open()

            ' On HANA the database name acts as a schema. It is set after opening so that
            ' unqualified table names such as "CRUsers" resolve to it.
            If Not ConnectOnlyServer AndAlso ServerType = IXVINOR_ClassLib.ADOTools.en_DataServerTypes.dst_HANADB Then
                cnParams.Execute("SET SCHEMA """ & B1CrystalBox_Tools.DatabaseName & """")
            End If

            GetAdocnParams = cnParams
        Catch ex As Exception
            Throw New Exception("CnxSQL : " + ex.Message + vbCrLf & ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Saves each DataGridView row by deleting any existing record for the email and then inserting
    ''' it again. Saving twice therefore gives the same result as saving once. Errors end in a
    ''' message box, so rows saved before a failure stay written.
    ''' </summary>
    Public Shared Sub SaveExternalEmail(ByVal pExportCode As Integer, ByRef pGrid As DataGridView, ByRef cnADO As ADODB.Connection, ByVal pFormManager As B1CrystalBox_Tools.enFormManager)
        Try
            Dim rs As ADODB.Recordset = New ADODB.Recordset
            For i As Integer = 0 To pGrid.Rows.Count - 1
                Dim dgr As DataGridViewRow = pGrid.Rows(i)
                ' With an export code, the email is read from column 1 and the flags from columns
                ' 3 to 5. The record goes to CRUsers with NotifSAP set to 0. Without an export
                ' code, columns 0 to 3 are written to ExternalEmails.
                If pExportCode > -1 Then
                    Dim Email As String
                    Dim S As Int16
                    Dim SCC As Int16
                    Dim SCCi As Int16

                    Email = dgr.Cells(1).Value
                    ' A checked Boolean converts to -1 through CShort, and Math.Abs turns it into
                    ' 1, so flags are stored as 0 or 1.
                    S = Math.Abs(CShort(dgr.Cells(3).Value))
                    SCC = Math.Abs(CShort(dgr.Cells(4).Value))
                    SCCi = Math.Abs(CShort(dgr.Cells(5).Value))

                    ' A DELETE or INSERT returns no rows, which leaves the recordset closed, so
                    ' the same rs object can be opened again for the next statement.
                    rs.Open("DELETE FROM ""CRUsers"" WHERE ""CRExportCode"" = " + pExportCode.ToString + " AND ""E_Mail"" = '" & Replace(Email, "'", "''") & "'", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    rs.Open("INSERT INTO ""CRUsers""(""CRExportCode"", ""E_Mail"", ""NotifSAP"", ""NotifE_Mail"", ""NotifE_MailCC"", ""NotifE_MailCCi"") VALUES(" + pExportCode.ToString + ", '" + Replace(Email, "'", "''") + "', 0, " & S & " ," & SCC & " ," & SCCi & ")", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Else
                    Try
                        Dim Email As String
                        Dim S As Int16
                        Dim SCC As Int16
                        Dim SCCi As Int16

                        Email = dgr.Cells(0).Value
                        S = Math.Abs(CShort(dgr.Cells(1).Value))
                        SCC = Math.Abs(CShort(dgr.Cells(2).Value))
                        SCCi = Math.Abs(CShort(dgr.Cells(3).Value))

                        rs.Open("DELETE FROM ""ExternalEmails"" WHERE ""Email"" = '" & Replace(Email, "'", "''") & "'", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                        rs.Open("INSERT INTO ""ExternalEmails""(""Email"",""NotifE_Mail"",""NotifE_MailCC"",""NotifE_MailCCi"") VALUES('" & Replace(Email, "'", "''") & "'," & S & "," & SCC & "," & SCCi & ")", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    Catch ex As Exception
                        ' A duplicate-key failure is replaced by a generic save-error message. Any
                        ' other exception is rethrown unchanged to the outer handler.
                        If ex.Message.Contains("The duplicate key value is") Then
                            Throw New Exception("erreur d'enregistrement des email externes")
                        Else
                            Throw
                        End If
                    End Try
                End If
            Next i
            rs = Nothing
        Catch ex As Exception
            MsgBox("SaveExternalEmail : " + ex.Message + vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces "$date" and "$time" with the current local time. By default the result is compact
    ''' and zero-padded: month 3 and day 5 give yyyy + "03" + "05", and 9:07 gives "0907". When
    ''' goodFormat is True, the short date and short time formats of the current culture are used
    ''' instead.
    ''' </summary>
    Public Shared Function getStrWithAlias(ByVal pStr As String, Optional ByVal goodFormat As Boolean = False) As String
        Dim str As String = ""

        If goodFormat = False Then
            str = pStr.Replace("$date", CStr(Now.Year.ToString + IIf(Now.Month.ToString.Length = 1, "0" + Now.Month.ToString, Now.Month.ToString) + IIf(Now.Day.ToString.Length = 1, "0" + Now.Day.ToString, Now.Day.ToString)))
            str = str.Replace("$time", CStr(IIf(Now.Hour.ToString.Length = 1, "0" + Now.Hour.ToString, Now.Hour.ToString) + IIf(Now.Minute.ToString.Length = 1, "0" + Now.Minute.ToString, Now.Minute.ToString)))
        Else
            str = pStr.Replace("$date", Now.ToShortDateString)
            str = str.Replace("$time", Now.ToShortTimeString)
        End If

        Return str
    End Function

    ''' <summary>
    ''' Each key must contain the "$$$" separator. A key without it leaves s(1) out of range and
    ''' raises an exception, which is wrapped with the function name. Values are inserted as plain
    ''' text, without quotes.
    ''' </summary>
    Public Shared Function getStrViaParamsRPT(ByVal pReq As String, ByRef pHT As System.Collections.Hashtable) As String
        Try
            Dim str As String = pReq
            For Each str2 As String In pHT.Keys
                Dim s() As String = Split(str2, SeparatorHTKeyParamsRPT)
                str = str.Replace("$[" + s(0).ToString + "]", pHT.Item(str2).ToString)
                str = str.Replace("$[" + s(1).ToString + "]", pHT.Item(str2).ToString)
            Next
            Return str
        Catch ex As Exception
            Throw New Exception("getStrViaParamsRPT : " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Replaces "$[n]" by field position and "$[FieldName]" by field name with each field's value.
    ''' Date fields are formatted as dd-MM-yyyy and every other type uses ToString.
    ''' </summary>
    Public Shared Function getStrViaParamsRPTSQL(ByVal pReq As String, ByRef pRS As SAPbobsCOM.Recordset) As String
        Try
            Dim str As String = pReq
            For xfields As Integer = 0 To pRS.Fields.Count - 1
                Select Case pRS.Fields.Item(xfields).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        str = str.Replace("$[" + xfields.ToString + "]", CDate(pRS.Fields.Item(CInt(xfields)).Value).ToString("dd-MM-yyyy"))
                        str = str.Replace("$[" + pRS.Fields.Item(CInt(xfields)).Name + "]", CDate(pRS.Fields.Item(CInt(xfields)).Value).ToString("dd-MM-yyyy"))
                    Case Else
                        str = str.Replace("$[" + xfields.ToString + "]", pRS.Fields.Item(CInt(xfields)).Value.ToString)
                        str = str.Replace("$[" + pRS.Fields.Item(CInt(xfields)).Name + "]", pRS.Fields.Item(CInt(xfields)).Value.ToString)
                End Select
            Next
            Return str
        Catch ex As Exception
            Throw New Exception("getStrViaParamsRPTSQL : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Query variant: each value is passed through StrClean and enclosed in single quotes, and
    ''' numeric fields are quoted as well. A field of any type other than alpha, memo, date, numeric
    ''' or float stops the substitution with an exception naming the field index and type.
    ''' </summary>
    Public Shared Function getReqViaParamsRPTSQL(ByVal pReq As String, ByRef pRS As SAPbobsCOM.Recordset) As String
        Try
            Dim str As String = pReq
            For xfields As Integer = 0 To pRS.Fields.Count - 1
                Select Case pRS.Fields.Item(xfields).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo, SAPbobsCOM.BoFieldTypes.db_Date
                        str = str.Replace("$[" + xfields.ToString + "]", "'" & IXVINOR_ClassLib.Objets.StrClean((pRS.Fields.Item(CInt(xfields)).Value).ToString, False) & "'")
                        str = str.Replace("$[" + pRS.Fields.Item(CInt(xfields)).Name + "]", "'" & IXVINOR_ClassLib.Objets.StrClean((pRS.Fields.Item(CInt(xfields)).Value).ToString, False) & "'")
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFieldTypes.db_Float
                        str = str.Replace("$[" + xfields.ToString + "]", "'" & IXVINOR_ClassLib.Objets.StrClean((pRS.Fields.Item(CInt(xfields)).Value).ToString, False) & "'")
                        str = str.Replace("$[" + pRS.Fields.Item(CInt(xfields)).Name + "]", "'" & IXVINOR_ClassLib.Objets.StrClean((pRS.Fields.Item(CInt(xfields)).Value).ToString, False) & "'")
                    Case Else
                        Throw New Exception("Le type du champ " & xfields.ToString & " n'est pas reconnu (" & pRS.Fields.Item(CInt(xfields)).Type.ToString & ")")
                End Select
            Next
            Return str
        Catch ex As Exception
            ' The prefix in the error message is getReqViaParamsSQL, not this function's name.
            Throw New Exception("getReqViaParamsSQL : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same alias rule as getStrViaParamsRPT, but each value is passed through StrClean and wrapped
    ''' in single quotes so it can sit in a SQL query. Keys without the "$$$" separator raise an
    ''' exception.
    ''' </summary>
    Public Shared Function getReqViaParamsRPT(ByVal pReq As String, ByRef pHT As System.Collections.Hashtable) As String
        Try
            Dim str As String = pReq
            For Each str2 As Object In pHT.Keys
                Dim s() As String = Split(CStr(str2), SeparatorHTKeyParamsRPT)
                str = str.Replace("$[" + s(0).ToString + "]", "'" & IXVINOR_ClassLib.Objets.StrClean(pHT.Item(str2).ToString, False) + "'")
                str = str.Replace("$[" + s(1).ToString + "]", "'" & IXVINOR_ClassLib.Objets.StrClean(pHT.Item(str2).ToString, False) + "'")
            Next
            Return str
        Catch ex As Exception
            Throw New Exception("getReqViaParamsRPT : " & ex.Message)
        End Try
    End Function

End Class
