Partial Public Class SBOTools
#Region "VB SBOTools Native Constructor"


    ''' <summary>
    ''' Runs before the first access to any shared member, including the SBOcomp setter, so _SboComp
    ''' is still Nothing here and only the registry values are loaded; LoadSettings has to be called
    ''' again once a company is connected for the database overrides to apply.
    ''' </summary>
    Shared Sub New()
        LoadSettings("")
    End Sub

    ''' <summary>
    ''' Extraction d'un fichier embarqué vers le répertoire temporaire
    ''' </summary>
    Friend Shared Function GetEmbeddedFile(ByVal pFileName As String) As String
        Dim sTemp As String

        ' Both the extraction target and the returned path come from the same temp directory, so
        ' the returned path is correct only if ExtractRessource writes the file there under
        ' pFileName.
        sTemp = My.Computer.FileSystem.SpecialDirectories.Temp
        ' The resource name is pFileName prefixed with "LorriNo."; a new SBOTools instance is
        ' created only to obtain its Type for the call.
        IXVINOR_ClassLib.Objets.ExtractRessource("LorriNo." & pFileName, My.Computer.FileSystem.SpecialDirectories.Temp, New SBOTools().GetType)
        sTemp = sTemp & "\" & pFileName
        Return sTemp
    End Function

    ''' <summary>
    ''' Settings are resolved in three layers: field initializers, then the registry, then at most
    ''' one matching database row. Each layer keeps the previous value wherever it has nothing to
    ''' say.
    ''' </summary>
    Public Shared Sub LoadSettings(Optional ByVal AppName As String = "")
        If AppName = "" Then
            AppName = My.Application.Info.ProductName
        End If
        ' GetSetting receives the current value as its default, so a missing key keeps the field
        ' initializer. The returned string is converted implicitly to Boolean, Integer or the
        ' enum, for example "True" becomes True.
        LogInFile = GetSetting(AppName, "Config", "LogInFile", LogInFile)
        LogInDB = GetSetting(AppName, "Config", "LogInDB", LogInDB)
        LogLevel = GetSetting(AppName, "Config", "LogLevel", LogLevel)
        LogAutoType = GetSetting(AppName, "Config", "LogAutoType", LogAutoType)
        LogFile = GetSetting(AppName, "Config", "LogFile", LogFile)
        If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then

            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try

                Dim sHOSTNAME As String = System.Environment.MachineName
                Dim sUSERNAME As String = System.Environment.UserName

                ' Lookup order is exact user and host, then that user on host '*', then user '*'
                ' on this host, then '*' for both. For user A on host H, a row (A,'*') wins over
                ' ('*',H), and the first query that returns a row stops the search.
                oRecordSet.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username"" ='" & IXVINOR_ClassLib.Objets.StrClean(sUSERNAME, False) & "' and ""U_Hostname"" ='" & IXVINOR_ClassLib.Objets.StrClean(sHOSTNAME, False) & "'")
                If oRecordSet.EOF Then
                    oRecordSet.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='" & IXVINOR_ClassLib.Objets.StrClean(sUSERNAME, False) & "' and ""U_Hostname""='*'")
                End If
                If oRecordSet.EOF Then
                    oRecordSet.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='*' and ""U_Hostname""='" & IXVINOR_ClassLib.Objets.StrClean(sHOSTNAME, False) & "'")
                End If
                If oRecordSet.EOF Then
                    oRecordSet.DoQuery("select * from ""@IXVINOR_SBOTLOGP"" where ""U_Username""='*' and ""U_Hostname""='*'")
                End If
                ' Each column has a "keep current value" sentinel: "-" for the two flags, -1 for
                ' the level and the auto type, and an empty string for the file. Only the columns
                ' without a sentinel override the registry.
                If Not oRecordSet.EOF Then
                    ' The flag becomes True only for "Y"; any other value except "-" (for example
                    ' "N" or "") sets it to False.
                    If oRecordSet.Fields.Item("U_LogInFile").Value <> "-" Then LogInFile = oRecordSet.Fields.Item("U_LogInFile").Value = "Y"
                    If oRecordSet.Fields.Item("U_LogInDB").Value <> "-" Then LogInDB = oRecordSet.Fields.Item("U_LogInDB").Value = "Y"
                    If oRecordSet.Fields.Item("U_LogLevel").Value <> -1 Then LogLevel = oRecordSet.Fields.Item("U_LogLevel").Value
                    If oRecordSet.Fields.Item("U_LogAutoType").Value <> -1 Then LogAutoType = oRecordSet.Fields.Item("U_LogAutoType").Value
                    If oRecordSet.Fields.Item("U_LogFile").Value.ToString <> "" Then LogFile = oRecordSet.Fields.Item("U_LogFile").Value

                End If
                ' The COM recordset is released on both the success path and the error path before
                ' the exception is rethrown.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            Catch ex As Exception
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
                Throw ex
            End Try
        End If
        ' Runs whether or not a database row was found. It expands the literal "%temp%"
        ' placeholder written by SaveSettings, and the match is case-sensitive, so "%TEMP%" stays
        ' unchanged.
        LogFile = LogFile.Replace("%temp%", Environment.GetEnvironmentVariable("temp"))
    End Sub

    ''' <summary>
    ''' Writes only the registry layer, so values that came from a database row are persisted to the
    ''' registry as they currently stand.
    ''' </summary>
    Public Shared Sub SaveSettings(Optional ByVal AppName As String = "")
        If AppName = "" Then
            AppName = My.Application.Info.ProductName
        End If
        SaveSetting(AppName, "Config", "LogInFile", LogInFile)
        SaveSetting(AppName, "Config", "LogInDB", LogInDB)
        SaveSetting(AppName, "Config", "LogLevel", LogLevel)
        SaveSetting(AppName, "Config", "LogAutoType", LogAutoType)
        ' The real temp path is written back as "%temp%", so the stored value round-trips through
        ' LoadSettings on another profile or machine.
        SaveSetting(AppName, "Config", "LogFile", LogFile.Replace(Environment.GetEnvironmentVariable("temp"), "%temp%"))
    End Sub


#End Region

    ''' <summary>
    ''' Creates the SQL-parameters user table and its two alphanumeric fields, each only if missing,
    ''' so a rerun resumes where a previous run stopped. It returns False at the first failed Add
    ''' and leaves the pieces already created in place.
    ''' </summary>
    Public Shared Function InitIXVINOR_SBOTSQL() As Boolean
        Dim iRet As Integer
        Dim sTableName As String = "IXVINOR_SBOTSQL"

        If Not UDTExists(sTableName) Then
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = sTableName
            oUserTablesMD.TableDescription = "params SQL de IXVINOR_SBOTools"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            iRet = oUserTablesMD.Add()
            ' The metadata object is released before the result is tested, so it is freed even
            ' when Add failed.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTablesMD)
            If iRet <> 0 Then Return False
        End If

        If Not UDFExists(sTableName, "SQLLogin") Then
            Dim oUserFieldLoginMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldLoginMD.TableName = sTableName
            oUserFieldLoginMD.Name = "SQLLogin"
            oUserFieldLoginMD.Description = "Login SQL"
            oUserFieldLoginMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldLoginMD.EditSize = 250
            iRet = oUserFieldLoginMD.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldLoginMD)
            If iRet <> 0 Then Return False
        End If

        If Not UDFExists(sTableName, "SQLPass") Then
            Dim oUserFieldPassMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldPassMD.TableName = sTableName
            oUserFieldPassMD.Name = "SQLPass"
            oUserFieldPassMD.Description = "Password SQL"
            oUserFieldPassMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldPassMD.EditSize = 250
            iRet = oUserFieldPassMD.Add()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldPassMD)
            If iRet <> 0 Then Return False
        End If

        ' Forces collection after the metadata objects have been released.
        System.GC.Collect()
        Return True
    End Function

    ''' <summary>
    ''' Installs the parameters table and its memo field, then makes sure an exclusion list is
    ''' present. pmodif is set to True only when something was created and is never reset, so the
    ''' caller must initialise it.
    ''' </summary>
    Public Shared Sub CheckInstallSBOTParams(ByRef pmodif As Boolean)
        If Not UDTExists("IXVINOR_SBOTPARAMS") Then
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "IXVINOR_SBOTPARAMS"
            oUserTablesMD.TableDescription = "Paramètres IXVINOR_SBOTOOLS"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            ' A failed Add throws with the company's last error text instead of returning a status
            ' like InitIXVINOR_SBOTSQL.
            If oUserTablesMD.Add() <> 0 Then Throw (New System.Exception("Impossible de créer la table 'IXVINOR_SBOTPARAMS' : " & SBOcomp.GetLastErrorDescription()))

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTablesMD)
            pmodif = True
        End If

        If Not UDFExists("IXVINOR_SBOTPARAMS", "CORRDOC_EXCL") Then
            Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldMD.TableName = "IXVINOR_SBOTPARAMS"
            oUserFieldMD.Name = "CORRDOC_EXCL"
            oUserFieldMD.Description = "Excl. nom. corrigedoc"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldMD.Add() <> 0 Then Throw (New System.Exception("Impossible de créer le champ 'CORRDOC_EXCL' pour la table 'IXVINOR_SBOTPARAMS' : " & SBOcomp.GetLastErrorDescription()))

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
            pmodif = True
        End If

        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Reads the first row only. With no row, a row with Code '1' is inserted holding the
        ' default semicolon-separated list of property names.
        oRecordSet.DoQuery("SELECT ""U_CORRDOC_EXCL"" FROM ""@IXVINOR_SBOTPARAMS""")
        If oRecordSet.EoF Then
            oRecordSet.DoQuery("INSERT INTO ""@IXVINOR_SBOTPARAMS"" (""Code"", ""Name"", ""U_CORRDOC_EXCL"") VALUES ('1','1', 'VatGroup;UnitPrice;TaxLiable;TaxTotal;DiscountPercent;LineTotal;GrossBuyPrice;GrossBase;GrossProfitTotalBasePrice;Price;PriceAfterVAT;Currency;NetTaxAmount;TaxPercentagePerRow')")
        Else
            ' An existing but empty list is filled in. The UPDATE has no WHERE clause, so every
            ' row of the table receives the default.
            If oRecordSet.Fields.Item("U_CORRDOC_EXCL").Value = "" Then
                oRecordSet.DoQuery("UPDATE ""@IXVINOR_SBOTPARAMS"" SET ""U_CORRDOC_EXCL""='VatGroup;UnitPrice;TaxLiable;TaxTotal;DiscountPercent;LineTotal;GrossBuyPrice;GrossBase;GrossProfitTotalBasePrice;Price;PriceAfterVAT;Currency;NetTaxAmount;TaxPercentagePerRow'")
            End If
        End If

        System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
    End Sub

    ''' <summary>
    ''' Checks the table's existence before calling InitIXVINOR_SBOTSQL, so its missing fields are
    ''' added only when the table itself is absent.
    ''' </summary>
    Public Shared Sub CheckInstallSBOTALTCNXParams(ByRef pmodif As Boolean)
        ' Paramètres SQL
        If Not UDTExists("IXVINOR_SBOTSQL") Then
            If InitIXVINOR_SBOTSQL() Then
                pmodif = True
            Else
                ' Converts the Boolean failure from InitIXVINOR_SBOTSQL into an exception carrying
                ' the company's last error description.
                Throw (New System.Exception("Impossible de créer la table 'IXVINOR_SBOTSQL' : " & SBOcomp.GetLastErrorDescription()))
            End If
        End If

        ' Paramètres de connexion alternative (nom d'au plus 19 caractères, limite des tables utilisateur)
        If Not UDTExists("IXVINOR_SBOTALTCNX") Then
            ' Table creation and each field creation are guarded separately, so a partially
            ' installed table gets only its missing fields.
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "IXVINOR_SBOTALTCNX"
            oUserTablesMD.TableDescription = "Paramètres cnx. DI alt."
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject

            If oUserTablesMD.Add <> 0 Then Throw (New System.Exception("Impossible de créer la table 'IXVINOR_SBOTALTCNX' : " & SBOcomp.GetLastErrorDescription()))

            pmodif = True
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserTablesMD)
        End If

        If Not UDFExists("IXVINOR_SBOTALTCNX", "UserSAP") Then
            Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldMD.TableName = "IXVINOR_SBOTALTCNX"
            oUserFieldMD.Name = "UserSAP"
            oUserFieldMD.Description = "Code utilisateur"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Sets Size to 100 characters, whereas InitIXVINOR_SBOTSQL sets EditSize to 250 for
            ' its fields.
            oUserFieldMD.Size = 100
            If oUserFieldMD.Add <> 0 Then Throw (New System.Exception("Impossible de créer le champ 'UserSAP' pour la table 'IXVINOR_SBOTALTCNX' : " & SBOcomp.GetLastErrorDescription()))

            pmodif = True
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
        End If

        If Not UDFExists("IXVINOR_SBOTALTCNX", "PassSAP") Then
            Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFieldMD.TableName = "IXVINOR_SBOTALTCNX"
            oUserFieldMD.Name = "PassSAP"
            oUserFieldMD.Description = "Mots de passe"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.Size = 100
            If oUserFieldMD.Add <> 0 Then Throw (New System.Exception("Impossible de créer le champ 'PassSAP' pour la table 'IXVINOR_SBOTALTCNX' : " & SBOcomp.GetLastErrorDescription()))

            pmodif = True

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldMD)
        End If
    End Sub


End Class
