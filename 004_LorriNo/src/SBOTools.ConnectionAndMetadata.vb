' Connects an add-in to the running SAP Business One client through the UI API and gets a DI API
' company, keeping them in the shared fields SBOapp, SBOforms and SBOcomp that the other methods
' here read. ConnectSboAlt adds a second DI login under another SAP user: the credentials are
' stored encrypted in the user table @IXVINOR_SBOTALTCNX, a dialog asks for them when none are
' stored, and the result goes into _SBOcomp_Alt. The metadata helpers query system tables (CUFD,
' UFD1, OUKD, OUTB) through SBOcomp recordsets, or load user table, field and key metadata objects
' to test, create, rename, resize or remove them. Connect must therefore succeed before any helper
' runs, because each one dereferences SBOcomp, and ConnectOnlyUI leaves it Nothing. Connection
' failures are reported through LastErrorNum, LastErrorString and LastErrorSource, while the
' metadata updaters return the DI API result code.
Imports SAPbobsCOM
Imports IXVINOR_ClassLib

Partial Public Class SBOTools

#Region "Déclaration des variables"
#End Region

#Region "Méthodes liées à la connexion DI & UI"
    ''' <summary>
    ''' Seulement pour les ODBC
    ''' </summary>
    ''' <remarks>pForceSBO2005CompatibilityMode=True à utiliser seulement sur les ODBC (non testé sur un ODBC SBO2005)</remarks>
    Public Shared Function Connect(
                            Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", Optional ByVal pForceSBO2005CompatibilityMode As Boolean = False, Optional ByVal pDebugLog As Boolean = False) As Boolean
        ' Any exception in either branch lands in the Catch below, which fills the LastError
        ' fields and returns False instead of propagating.
        Try
            ' The compatibility branch does not take the UI's company with GetDICompany. It builds
            ' its own DI Company and logs it in through the UI session: cookie, then context, then
            ' SetSboLoginContext, then Connect.
            If pForceSBO2005CompatibilityMode = True Then
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : pForceSBO2005CompatibilityMode=True")
                End If
                'SBO2005
                Dim liSboGuiApi As New SAPbouiCOM.SboGuiApi
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SboGuiApi.Connect")
                End If
                liSboGuiApi.Connect(pConnectionString)
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SboGuiApi.GetApplication")
                End If
                SBOapp = liSboGuiApi.GetApplication(-1)

                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : New Company")
                End If
                Dim SboDiCompany As New SAPbobsCOM.Company
                Dim stxtSboCookie, stxtSboContext As String
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : GetContextCookie")
                End If
                ' The cookie must come from the new Company before the UI is asked for a context,
                ' because GetConnectionContext builds the context for that cookie.
                stxtSboCookie = SboDiCompany.GetContextCookie()
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : GetConnectionContext")
                End If
                stxtSboContext = SboApp.Company.GetConnectionContext(stxtSboCookie)

                ' The previous DI connection is dropped before the new login is tried. If the
                ' login below fails, SBOcomp still refers to this disconnected company.
                If Not SBOcomp Is Nothing AndAlso SBOcomp.Connected Then
                    If pDebugLog = True Then
                        Objets.AddEventLog("Connect : Disconnect")
                    End If
                    SBOcomp.Disconnect()
                End If

                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SetSboLoginContext")
                End If
                ' A non-zero result returns False without setting any LastError field, so callers
                ' see stale error text in that case.
                If SboDiCompany.SetSboLoginContext(stxtSboContext) <> 0 Then
                    Return False
                End If

                ' SBOforms is assigned before the DI connect, so it is set even when the Connect
                ' call below fails.
                SBOforms = SBOapp.Forms

                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : Connect")
                End If
                ' Connect returns 0 on success, and only then does SBOcomp point at the new
                ' company. Any other value is read back with GetLastError.
                If SboDiCompany.Connect = 0 Then
                    SBOcomp = SboDiCompany
                    Return True
                Else
                    LastErrorSource = "SBOTools.Connect"
                    SboDiCompany.GetLastError(LastErrorNum, LastErrorString)
                    ' For the "Resource error" message, a French hint is appended telling the user
                    ' to delete %TEMP%\SM_OBS_DLL and restart the client. The same text is added
                    ' in the Catch and in ConnectSboAlt.
                    If LastErrorString = "Resource error" Then
                        LastErrorString = LastErrorString & " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
                    End If
                    If pDebugLog = True Then
                        Objets.AddEventLog("Connect : " & LastErrorString, EventLogEntryType.Error)
                    End If
                    Return False
                End If
            Else
                'SBO2007 et SBO9.0
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : pForceSBO2005CompatibilityMode=False")
                End If
                Dim liSboGuiApi As New SAPbouiCOM.SboGuiApi
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SboGuiApi.Connect(" & pConnectionString & ")")
                End If
                liSboGuiApi.Connect(pConnectionString)
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SboGuiApi.GetApplication()")
                End If
                SBOapp = liSboGuiApi.GetApplication(-1)
                SBOforms = SBOapp.Forms
                If pDebugLog = True Then
                    Objets.AddEventLog("Connect : SboGuiApi.GetDICompany")
                End If
                ' GetDICompany reuses the UI client's own session, so no separate login or
                ' credentials are needed.
                SBOcomp = SBOapp.Company.GetDICompany
                Return True
            End If
        Catch ex As Exception
            ' The legacy Err object is read here rather than ex; inside a Catch it reflects the
            ' same exception.
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            If LastErrorString = "Resource error" Then
                LastErrorString = LastErrorString & " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
            End If
            LastErrorSource = Err.Source
            If pDebugLog = True Then
                Objets.AddEventLog("Connect : " & LastErrorString, EventLogEntryType.Error)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attaches to the UI only and clears SBOcomp. After this, every helper that uses SBOcomp fails
    ''' until Connect is called.
    ''' </summary>
    Public Shared Function ConnectOnlyUI(Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056") As Boolean
        Try
            Dim liSboGuiApi As New SAPbouiCOM.SboGuiApi
            liSboGuiApi.Connect(pConnectionString)
            SBOapp = liSboGuiApi.GetApplication(-1)
            SBOforms = SBOapp.Forms
            SBOcomp = Nothing
            Return True
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connexion via SQL
    ''' </summary>
    ''' <remarks>MsgBox en cas d'erreur de connexion</remarks>
    Public Shared Sub ConnectSboAlt(Optional ByVal pAppName As String = "")
        ' Runs before anything else. SQLLogin and SQLPassword, read further down, are used only
        ' when the main company is not a trusted connection.
        CheckSQLInfo()

        Dim lrstTmp As SAPbobsCOM.Recordset
        ' The lookup table is read through the main SBOcomp, so Connect must already have
        ' succeeded.
        lrstTmp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim lAppName As String = pAppName
        ' An empty pAppName falls back to the product name, which becomes the Code of the
        ' credentials row. The dialog title below still shows pAppName, which may be blank.
        If lAppName = "" Then lAppName = My.Application.Info.ProductName

        ' The key given to StrCrypt and StrDecrypt is built from the application name plus a fixed
        ' suffix. A row written under one name therefore only decrypts with the key derived from
        ' that same name.
        Dim lPass As Object = Objets.MD5(lAppName & CStr("K¨."))

        lrstTmp.DoQuery("Select * from ""@IXVINOR_SBOTALTCNX"" where ""Code""='" & Objets.StrClean(lAppName) & "'")
        ' No stored credentials means the user is asked for them. They are saved and the method
        ' calls itself, so the second pass takes the connect branch.
        If lrstTmp.EoF Then
            Dim litAskSqlCon As New AskSqlCon
            litAskSqlCon.Text = "Connexion alternative pour " & pAppName
            litAskSqlCon.LabLog.Text = "Code utilisateur SAP"
            litAskSqlCon.LabPass.Text = "Mots de passe"
            If litAskSqlCon.ShowDialog() = DialogResult.OK Then
                ' Delete-then-insert keeps at most one row per Code. Code and Name both hold the
                ' application name, and only the password is stored encrypted.
                lrstTmp.DoQuery("DELETE FROM ""@IXVINOR_SBOTALTCNX"" where ""Code""='" & Objets.StrClean(lAppName) & "'")
                lrstTmp.DoQuery("INSERT INTO ""@IXVINOR_SBOTALTCNX"" (""Code"", ""Name"", ""U_UserSAP"", ""U_PassSAP"") VALUES ('" & Objets.StrClean(lAppName) & "','" & Objets.StrClean(lAppName) & "','" & Objets.StrClean(litAskSqlCon.tSQLLogin.Text) & "','" & Objets.StrClean(Objets.StrCrypt(litAskSqlCon.tSqlPass.Text, lPass)) & "')")
                ' The recursive call re-reads the row just inserted. Return stops this frame from
                ' continuing with the old, empty recordset.
                ConnectSboAlt(pAppName)
                Return
            Else
                ' Cancelling the dialog is the only way out of the ask-store-retry cycle without a
                ' connection, and it surfaces as an exception.
                Throw New Exception("Connexion alternative non définie")
            End If
        Else
            ' The new Company is fresh, so the Connected check only matters if the constructor
            ' returned a live object. Server, license and language settings are copied from the
            ' main connection so both point at the same database.
            Dim lComp As New SAPbobsCOM.Company
            If lComp.Connected Then lComp.Disconnect()

            lComp.DbServerType = SBOcomp.DbServerType
            lComp.Server = SBOcomp.Server
            lComp.UseTrusted = SBOcomp.UseTrusted
            lComp.LicenseServer = SBOcomp.LicenseServer
            lComp.language = SBOcomp.language

            lComp.CompanyDB = SBOcomp.CompanyDB
            ' Database credentials are set only for non-trusted connections; trusted ones rely on
            ' the Windows identity.
            If lComp.UseTrusted = False Then
                lComp.DbUserName = SQLLogin
                lComp.DbPassword = SQLPassword
            End If

            ' Only the SAP user differs from the main connection: the user name comes from the row
            ' and the password is decrypted with the same key that encrypted it.
            lComp.UserName = CType(lrstTmp.Fields.Item("U_UserSAP").Value, Object).ToString
            lComp.Password = Objets.StrDecrypt(CType(lrstTmp.Fields.Item("U_PassSAP").Value, Object).ToString, lPass)

            ' On success the alternate company is kept in _SBOcomp_Alt. On failure that field is
            ' cleared before the retry.
            If lComp.Connect = 0 Then
                _SBOcomp_Alt = lComp
            Else
                _SBOcomp_Alt = Nothing
                lComp.GetLastError(LastErrorNum, LastErrorString)
                If LastErrorString = "Resource error" Then
                    LastErrorString = LastErrorString & " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
                End If

                ' After the message, the stored row is deleted and the method recurses. The user
                ' is asked again, so this repeats until a login succeeds or the dialog is
                ' cancelled.
                MsgBox("Une erreur est survenue à l'établissement de la connexion : " & LastErrorString)

                lrstTmp.DoQuery("DELETE FROM ""@IXVINOR_SBOTALTCNX"" where ""Code""='" & Objets.StrClean(lAppName) & "'")
                ConnectSboAlt(pAppName)
            End If
            Return
        End If
    End Sub
#End Region

#Region "Méthodes liées aux UDT, UDF & SQL Objects"
    ''' <summary>
    ''' Case-insensitive linear search of UserTables. The loop stops at the last index without
    ''' comparing it, and the final Return does that comparison. With 3 tables and no match, i runs
    ''' 0, 1, 2, and item 2 is compared once more, giving False.
    ''' </summary>
    Public Shared Function UDTExists(ByVal pNomTable As String) As Boolean
        Dim i, icount As Integer
        icount = SBOcomp.UserTables.Count
        If icount > 0 Then
            i = 0
            Do While i < icount - 1 And SBOcomp.UserTables.Item(i).TableName.ToUpper <> pNomTable.ToUpper
                i += 1
            Loop
            Return SBOcomp.UserTables.Item(i).TableName.ToUpper = pNomTable.ToUpper
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Late-bound over any object exposing UserFields.Fields. The name is uppercased and given a U_
    ''' prefix, so "qty" is compared as "U_QTY". The scan works as in UDTExists, with the last index
    ''' checked by the Return.
    ''' </summary>
    Public Shared Function UDFExists(ByVal pSBO_Objet As Object, ByVal pNomUDF As String) As Boolean
        Dim i, lCount As Integer
        Dim lpNomUDF As String = pNomUDF.ToUpper
        If lpNomUDF.StartsWith("U_") = False Then lpNomUDF = "U_" & lpNomUDF
        lCount = pSBO_Objet.UserFields.Fields.Count
        If lCount > 0 Then
            i = 0
            Do While i < lCount - 1 And pSBO_Objet.UserFields.Fields.Item(i).Name.ToString.ToUpper <> lpNomUDF
                i += 1
            Loop
            Return pSBO_Objet.UserFields.Fields.Item(i).Name.ToString.ToUpper = lpNomUDF
        Else
            Return False
        End If
    End Function

    Public Shared Function UDFExists(ByVal pTable As String, ByVal pNomUDF As String) As Boolean
        Dim lTable As String = pTable.ToUpper
        ' CUFD keeps user-table IDs with the @ prefix and field aliases without U_, e.g.
        ' "ixvinor_x" and "U_Qty" are looked up as "@IXVINOR_X" and "QTY".
        If lTable.StartsWith("IXVINOR") Or lTable.StartsWith("OPT1") Then lTable = "@" & lTable
        Dim lChpName As String = pNomUDF.ToUpper.Trim
        If lChpName.StartsWith("U_") Then lChpName = lChpName.Substring(2)

        Dim lRsQuery As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        lRsQuery.DoQuery("SELECT 1 FROM ""CUFD"" WHERE UPPER(""TableID"") =UPPER('" & Objets.StrClean(lTable) & "') AND UPPER(""AliasID"") =UPPER('" & Objets.StrClean(lChpName) & "')")
        ' Any row at all means the field exists. The recordset is released right away so the COM
        ' object is not left for the garbage collector.
        UDFExists = Not lRsQuery.EoF
        System.Runtime.InteropServices.Marshal.ReleaseComObject(lRsQuery)
    End Function

    Public Shared Function SQL_ObjectExist(ByVal pName As String, ByVal pType As Sql_Object_Type) As Boolean
        ' Static locals survive between calls. A new ADO connection is taken only on the first
        ' call or when SBOcomp now points at a different company database, whose name is then
        ' passed to the ADO existence checks.
        Static lCnx As ADODB.Connection = Nothing
        Static lDB As String = ""
        If lDB = "" OrElse lDB <> SBOcomp.CompanyDB Then
            lCnx = GetADOcnx()
            lDB = SBOcomp.CompanyDB
        End If
        ' A pType value not listed here falls through, and the function returns the Boolean
        ' default, False.
        Select Case pType
            Case Sql_Object_Type.Vue : Return ADO.ViewExists(lDB, pName)
            Case Sql_Object_Type.Fonction : Return ADO.FunctionExists(lDB, pName)
            Case Sql_Object_Type.Procedure : Return ADO.ProcExists(lDB, pName)
            Case Sql_Object_Type.Table : Return ADO.TableExists(lDB, pName)
            Case Sql_Object_Type.TableType : Return ADO.TableTypeExists(lDB, pName)
        End Select
    End Function

    Public Shared Function ValidValueExists(ByVal pTable As String, ByVal pNomUDF As String, ByVal pValue As String) As Boolean
        Dim lTable As String = pTable.ToUpper
        ' Here only names starting with IXVINOR get the @ prefix.
        If lTable.StartsWith("IXVINOR") Then lTable = "@" & lTable
        Dim lChpName As String = pNomUDF.ToUpper.Trim
        If lChpName.StartsWith("U_") Then lChpName = lChpName.Substring(2)

        Dim lRsQuery As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' Joins the field definition to its valid values in UFD1 on TableID and FieldID. Table,
        ' field and value are all compared case-insensitively, so "y" matches a stored "Y".
        lRsQuery.DoQuery("SELECT 1 FROM ""CUFD"" INNER JOIN ""UFD1"" ON ""UFD1"".""TableID""=""CUFD"".""TableID"" AND ""UFD1"".""FieldID""=""CUFD"".""FieldID"" WHERE UPPER(""CUFD"".""TableID"")=UPPER('" & Objets.StrClean(lTable) & "') AND UPPER(""CUFD"".""AliasID"")=UPPER('" & Objets.StrClean(lChpName) & "')AND UPPER(""UFD1"".""FldValue"")=UPPER('" & Objets.StrClean(pValue) & "')")
        ValidValueExists = Not lRsQuery.EoF
        System.Runtime.InteropServices.Marshal.ReleaseComObject(lRsQuery)
    End Function

    Public Shared Function IndexExists(ByVal pTable As String, ByVal pIndexName As String) As Boolean
        Dim rsTemp As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rsTemp.DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('" & Objets.StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & Objets.StrClean(pIndexName) & "')")
        ' If the name as given finds nothing, it is retried with an @ prefix. Callers can pass
        ' "IXVINOR_X" or "@IXVINOR_X" and either is found.
        If rsTemp.EoF = True Then rsTemp.DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('@" & Objets.StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & Objets.StrClean(pIndexName) & "')")
        IndexExists = Not rsTemp.EoF
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rsTemp)
    End Function

    ''' <summary>
    ''' pUserFields is a comma-separated list of column aliases. The result is the DI API return
    ''' code from Add, where 0 means the key was created.
    ''' </summary>
    Public Shared Function CreateIndex(ByVal pTable As String, ByVal pIndexName As String, ByVal pUserFields As String, Optional ByVal pUnique As Boolean = False) As Integer
        Dim oUserIndex As SAPbobsCOM.UserKeysMD
        oUserIndex = SBOcomp.GetBusinessObject(BoObjectTypes.oUserKeys)
        oUserIndex.TableName = pTable.ToUpper
        oUserIndex.KeyName = pIndexName
        ' Without a comma, or with a comma only at position 0, the whole string is used as one
        ' alias.
        If pUserFields.IndexOf(",") < 1 Then
            oUserIndex.Elements.ColumnAlias = pUserFields
        Else
            ' For "U_A, U_B, U_C", Split gives three parts. The first two are set, each followed
            ' by Elements.Add(), which appends an empty element for the next alias, and the last
            ' is set after the loop with no extra Add, so no blank column is left.
            Dim lUF() As String = pUserFields.Split(",")
            Dim i As Integer
            For i = 0 To lUF.Length - 2
                oUserIndex.Elements.ColumnAlias = lUF(i).Trim
                oUserIndex.Elements.Add()
            Next
            oUserIndex.Elements.ColumnAlias = lUF(lUF.Length - 1).Trim
        End If
        If pUnique = True Then
            oUserIndex.Unique = SAPbobsCOM.BoYesNoEnum.tYES
        Else
            oUserIndex.Unique = SAPbobsCOM.BoYesNoEnum.tNO
        End If
        CreateIndex = oUserIndex.Add
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserIndex)
    End Function

    Public Shared Function RenameUDT(ByVal pTable As String, ByVal pNewDesc As String) As Integer
        Dim oUTT As SAPbobsCOM.UserTablesMD
        oUTT = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        ' The key is pTable exactly as passed. A table that is not found returns 0, which looks
        ' the same as a successful Update.
        If oUTT.GetByKey(pTable) Then
            oUTT.TableDescription = pNewDesc
            RenameUDT = oUTT.Update
        Else
            RenameUDT = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUTT)
    End Function

    Public Shared Function RemoveUDT(ByVal pTable As String) As Integer
        Dim oUTT As SAPbobsCOM.UserTablesMD
        oUTT = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        ' As in RenameUDT, a missing table also yields 0, so 0 alone does not prove that anything
        ' was removed.
        If oUTT.GetByKey(pTable) Then
            RemoveUDT = oUTT.Remove
        Else
            RemoveUDT = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUTT)
    End Function

    Public Shared Function RenameUDF(ByVal pTable As String, ByVal pNomUDF As String, ByVal pNewDesc As String) As Integer
        Dim lTable As String = pTable.ToUpper
        ' Only names starting with IXVINOR get the @ prefix, which the metadata key needs for user
        ' tables.
        If lTable.StartsWith("IXVINOR") Then lTable = "@" & lTable

        Dim oUDF As SAPbobsCOM.UserFieldsMD
        oUDF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        ' The field is located by table plus the numeric field ID that GetFieldID returns for the
        ' same prefixed table name. When nothing is found, 0 is returned just as for success.
        If oUDF.GetByKey(lTable, GetFieldID(lTable, pNomUDF)) Then
            oUDF.Description = pNewDesc
            RenameUDF = oUDF.Update
        Else
            RenameUDF = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
    End Function

    Public Shared Function RemoveUDF(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim lTable As String = pTable.ToUpper
        If lTable.StartsWith("IXVINOR") Then lTable = "@" & lTable

        Dim oUDF As SAPbobsCOM.UserFieldsMD
        oUDF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        If oUDF.GetByKey(lTable, GetFieldID(lTable, pNomUDF)) Then
            RemoveUDF = oUDF.Remove
        Else
            RemoveUDF = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
    End Function

    Public Shared Function ResizeUDF(ByVal pTable As String, ByVal pNomUDF As String, ByVal pNewsize As Integer) As Integer
        Dim lTable As String = pTable.ToUpper
        If lTable.StartsWith("IXVINOR") Then lTable = "@" & lTable

        Dim oUDF As SAPbobsCOM.UserFieldsMD
        oUDF = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        ' Only EditSize is changed before Update. Any other field property keeps the value loaded
        ' by GetByKey.
        If oUDF.GetByKey(lTable, GetFieldID(lTable, pNomUDF)) Then
            oUDF.EditSize = pNewsize
            ResizeUDF = oUDF.Update
        Else
            ResizeUDF = 0
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUDF)
    End Function

    Public Shared Function GetUDTDescription(ByVal pTable As String) As String
        Dim rsTmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' The table name is compared case-insensitively but used as passed, with no @ handling. A
        ' missing table gives Nothing rather than an empty string.
        rsTmp.DoQuery("Select ""Descr"" from ""OUTB"" where UPPER(""TableName"")=UPPER('" & Objets.StrClean(pTable) & "')")
        If rsTmp.EoF Then
            GetUDTDescription = Nothing
        Else
            GetUDTDescription = CStr(rsTmp.Fields.Item(0).Value)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rsTmp)
    End Function

    Public Shared Function GetUDFDescription(ByVal pTable As String, ByVal pNomUDF As String) As String
        Dim lTable As String = pTable.ToUpper
        ' Uses the same prefix and U_-stripping rules as the string overload of UDFExists, so the
        ' same inputs find the same CUFD row. Nothing is returned when the field is absent.
        If lTable.StartsWith("IXVINOR") Or lTable.StartsWith("OPT1") Then lTable = "@" & lTable
        Dim lChpName As String = pNomUDF.ToUpper.Trim
        If lChpName.StartsWith("U_") Then lChpName = lChpName.Substring(2)

        Dim rsTmp As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rsTmp.DoQuery("SELECT ""Descr"" FROM CUFD WHERE UPPER(""TableID"")=UPPER('" & Objets.StrClean(lTable) & "') AND UPPER(""AliasID"")=UPPER('" & Objets.StrClean(lChpName) & "') ")
        If rsTmp.EoF Then
            GetUDFDescription = Nothing
        Else
            GetUDFDescription = CStr(rsTmp.Fields.Item(0).Value)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(rsTmp)
    End Function

#End Region

End Class
