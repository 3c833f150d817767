' Renames a SQL object throughout an SBO company, and can also list the stored SQL texts that use
' given objects. RenameSQLObject first has ADOTools rename the object itself, then rewrites every
' saved user query (OUQR joined to OQCN) that references the old name. It then walks the
' databases, tables and text columns listed in RenameSQLObjectScope.xml and runs an UPDATE on each
' matching row. ExportParamsUsedBySQLObjects walks the same two sources read-only and writes
' matching texts to a file. Both use the shared ADOcnSBO connection and SBOcomp company, switch
' the current database with USE or SET SCHEMA, and switch back at the end. ParamsStdO1 picks an
' Ecotaxe management mode and ORs together the results of the matching install checks.
Imports ADODB
Imports System.Xml
Imports System.Web
Imports IXVINOR_ClassLib
Imports LorriNo.SBOTools.ADO

Imports SAPbobsCOM

Partial Public Class SBOTools

    ''' <summary>
    ''' Contient des procédures de tools pour utilisation avec ADO
    ''' </summary>
    Partial Public Class ADO

        'Connexion SBO
        ''' <summary>
        ''' Renommer un objet SQL (Table, Vue, Procédure stockée, Fonction, Types,...)  en base SBO
        ''' </summary>
        ''' <param name="pAncienNom">Ancien nom objet</param>
        ''' <param name="pNouveauNom">Nouveau nom (chaine vide pour supprimer)</param>
        ''' <param name="pFichierSauvegardeObjetsSQL">Chemin d'accès pour (Optionnel) fichier de sauvegarde pour les objets SQL</param>
        ''' <param name="pFichierCopieScriptDestinationObjetsSQL">Chemin d'accès pour (Optionnel) fichier copie du Script destiné à la suppression de l'objet dans base SBO (pour les objets SQL)</param>
        ''' <param name="pFichierSauvegardeObjetsAutres">Chemin d'accès pour (Optionnel) fichier de sauvegarde pour les objets autres que SQL</param>
        ''' <param name="pFichierCopieScriptDestinationAutres">Chemin d'accès pour (Optionnel) fichier copie du Script destiné à la suppression de l'objet dans base SBO (pour les objets autres que SQL)</param>
        Public Shared Sub RenameSQLObject(ByVal pAncienNom As String, ByVal pNouveauNom As String _
            , Optional ByVal pFichierSauvegardeObjetsSQL As String = "" _
            , Optional ByVal pFichierCopieScriptDestinationObjetsSQL As String = "" _
            , Optional ByVal pFichierSauvegardeObjetsAutres As String = "" _
            , Optional ByVal pFichierCopieScriptDestinationAutres As String = "")


            ' Runs before anything else because every later step uses ADOcnSBO and SBOcomp,
            ' including the object rename, the DI query loop and the database switches.
            VerifCnx()

            'Renommer objet SQL 
            ADOTools.RenameSQLObject(ADOcnSBO, SBOcomp.CompanyDB, pAncienNom, pNouveauNom _
               , pFichierSauvegardeObjetsSQL, pFichierCopieScriptDestinationObjetsSQL, SBOcomp.DbServerType)

            ' Each optional output file is written only when its path is non-empty. This header
            ' opens the user-query section, and the REQSQL IN FIELDS header written after the
            ' query loop closes it.
            If pFichierSauvegardeObjetsAutres <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegardeObjetsAutres, "-- ********************  USERQUERIES ***************************" & vbCrLf, True, False)
            End If
            If pFichierCopieScriptDestinationAutres <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierCopieScriptDestinationAutres, "-- ********************  USERQUERIES ***************************" & vbCrLf, True, False)
            End If

            ' ReqSQLString holds the text as read and ReqSQLString2 the same text after
            ' replacement. Both are reused later for the column values read through ADO.
            Dim ReqSQLString As String
            Dim ReqSQLString2 As String
            ' The Using block disposes the business object manager once the user-query loop ends,
            ' before the XML-driven phase begins.
            Using B1DiApp = New DI.BusinessObjectManager()

                Dim oRecordset As SAPbobsCOM.Recordset = B1DiApp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' QName is selected twice, and fields are read by name, so the duplicate does no
                ' harm. Sorting by CatName groups the entries written to the output files by
                ' category.
                oRecordset.DoQuery("SELECT T0.""IntrnalKey"",  T0.""QName"" , T1.""CatName"",  T0.""QName"" , T0.""QString""  from OUQR T0 Inner JOIN OQCN T1 on T0.""QCategory"" = T1.""CategoryId"" ORDER BY T1.""CatName""")

                Do While Not oRecordset.EoF
                    ReqSQLString = CStr(oRecordset.Fields.Item("QString").Value)
                    ' Only queries in which ExistsSQLObjectInReqSql finds the old name are written
                    ' to the files or overwritten; every other query is left untouched.
                    If ADOTools.ExistsSQLObjectInReqSql(ReqSQLString, pAncienNom) Then
                        ReqSQLString2 = ADOTools.ReplaceSQLObjectInReqSql(ReqSQLString, pAncienNom, pNouveauNom)

                        ' Both files get a header line such as "--Catégorie : Ventes / Requête :
                        ' Q1". The backup file then gets the original text and the copy-script
                        ' file gets the replaced text, so the two can be compared entry by entry.
                        If pFichierSauvegardeObjetsAutres <> "" Then
                            IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegardeObjetsAutres, "--Catégorie : " & oRecordset.Fields.Item("CatName").Value.ToString & " / Requête : " & oRecordset.Fields.Item("QName").Value.ToString & vbCrLf & ReqSQLString & vbCrLf, True, False)
                        End If
                        If pFichierCopieScriptDestinationAutres <> "" Then
                            IXVINOR_ClassLib.Objets.FileWrite(pFichierCopieScriptDestinationAutres, "--Catégorie : " & oRecordset.Fields.Item("CatName").Value.ToString & " / Requête : " & oRecordset.Fields.Item("QName").Value.ToString & vbCrLf & ReqSQLString2 & vbCrLf, True, False)
                        End If

                        ' The replaced text overwrites the query found under its category and
                        ' name.
                        CheckFormatedSearch(oRecordset.Fields.Item("CatName").Value.ToString, oRecordset.Fields.Item("QName").Value.ToString, ReqSQLString2, OverwriteQuery:=True)


                    End If
                    oRecordset.MoveNext()
                Loop
            End Using

            If pFichierSauvegardeObjetsAutres <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegardeObjetsAutres, "-- ********************  REQSQL IN FIELDS ***************************" & vbCrLf, True, False)
            End If
            If pFichierCopieScriptDestinationAutres <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierCopieScriptDestinationAutres, "-- ********************  REQSQL IN FIELDS ***************************" & vbCrLf, True, False)
            End If

            ' A single ADODB recordset is reused for every column of every table. It is opened per
            ' column and must be closed before the next Open.
            Dim rs As New ADODB.Recordset
            Dim MyXmlDoc As XmlDocument

            'XML de paramétrage
            MyXmlDoc = New XmlDocument
            ' The scope file is loaded from the application directory. XmlDocument.Load throws if
            ' the file is missing, and by then the object rename and the user-query rewrite have
            ' already been applied. The expected layout is a root whose children each have Name
            ' and Tables. Each table has Name, Fields and optional PrimaryKeys and Filtre.
            MyXmlDoc.Load(My.Application.Info.DirectoryPath & "\RenameSQLObjectScope.xml")
            'Parcours des bases à controller 
            For Each xNodeDB As XmlNode In MyXmlDoc.DocumentElement.ChildNodes

                ' XML comment nodes are skipped at every level, so the scope file can hold
                ' commented-out entries.
                If xNodeDB.NodeType <> XmlNodeType.Comment Then
                    Dim StrDBName As String
                    Dim StrSchemaName As String
                    StrDBName = xNodeDB.SelectSingleNode("./Name").InnerText
                    ' The value assigned here is always replaced just below. A Name of "SBO" means
                    ' the current company database (SBOcomp.CompanyDB), and any other name is used
                    ' as given.
                    StrSchemaName = xNodeDB.SelectSingleNode("./Name").InnerText
                    If StrDBName <> "SBO" Then
                        StrSchemaName = StrDBName
                    Else
                        StrSchemaName = SBOcomp.CompanyDB
                    End If
                    ' A database or schema that does not exist on the server is skipped without
                    ' any message.
                    If ADOTools.DataBaseExists(ADOcnSBO, StrSchemaName, SBOcomp.DbServerType) = True Then

                        'Positionnement sur la bonne base
                        Dim BaseSel As String = IIf(SBOcomp.DbServerType <> SAPbobsCOM.BoDataServerTypes.dst_HANADB, "USE [" & StrSchemaName & "];", "SET SCHEMA """ & StrSchemaName & """")
                        ' The USE or SET SCHEMA line also goes into the copy script, so the UPDATE
                        ' statements that follow run against the same database when the script is
                        ' replayed.
                        If pFichierCopieScriptDestinationAutres <> "" Then
                            IXVINOR_ClassLib.Objets.FileWrite(pFichierCopieScriptDestinationAutres, BaseSel & vbCrLf, True, False)
                        End If
                        ' Changes the current database of the shared connection. The table names
                        ' in the later SELECT and UPDATE statements are unqualified and resolve
                        ' against it, until the final statement switches back to the company
                        ' database.
                        ADOcnSBO.Execute(BaseSel)
                        Dim StrTableName As String
                        'Parcours des tables à traiter
                        For Each xNodeTable As XmlNode In xNodeDB.SelectSingleNode("./Tables").ChildNodes
                            If xNodeTable.NodeType <> XmlNodeType.Comment Then
                                StrTableName = xNodeTable.SelectSingleNode("./Name").InnerText
                                ' Tables missing from this database are skipped, as are missing
                                ' columns further down.
                                If ADOTools.TableExists(ADOcnSBO, StrSchemaName, StrTableName, SBOcomp.DbServerType) = True Then

                                    Dim strPrimaryKey As String = "Code"
                                    Dim strFiltre As String = ""
                                    ' When PrimaryKeys is absent, SelectSingleNode returns Nothing
                                    ' and reading InnerText throws. The catch then falls back to
                                    ' the single key "Code". Filtre is handled the same way and
                                    ' falls back to no filter.
                                    Try
                                        strPrimaryKey = xNodeTable.SelectSingleNode("./PrimaryKeys").InnerText
                                    Catch ex As Exception
                                        strPrimaryKey = "Code"
                                    End Try
                                    Try
                                        strFiltre = xNodeTable.SelectSingleNode("./Filtre").InnerText
                                    Catch ex As Exception
                                        strFiltre = ""
                                    End Try
                                    ' A $[DB] placeholder in the filter becomes the company
                                    ' database name, passed through StrClean and wrapped in
                                    ' quotes. For example, "DB = $[DB]" becomes "DB = 'MYDB'" when
                                    ' the company database is MYDB.
                                    strFiltre = strFiltre.Replace("$[" & "DB" & "]", "'" & IXVINOR_ClassLib.Objets.StrClean(SBOcomp.CompanyDB) & "'")
                                    ' The key list is comma-separated. Each key is trimmed, cast
                                    ' to nvarchar(200) and given its own name as alias, so
                                    ' rs.Fields(key) can read it later. For example, "Code,
                                    ' LineId" gives Cast("Code" as nvarchar(200)) as
                                    ' "Code",Cast("LineId" as nvarchar(200)) as "LineId".
                                    Dim strPrimaryKeys() As String = strPrimaryKey.Split(",")
                                    strPrimaryKey = ""
                                    For i As Integer = 0 To strPrimaryKeys.Length - 1
                                        If i > 0 Then
                                            strPrimaryKey += ","
                                        End If
                                        strPrimaryKey += "Cast(""" & strPrimaryKeys(i).Trim & """ as nvarchar(200)) as """ & strPrimaryKeys(i).Trim & """"
                                    Next
                                    Dim FieldToTreate As String
                                    Dim strSQL As String
                                    Dim OBtoReplace As String
                                    Dim ReqSQLasWhere As String

                                    For Each xNodeField As XmlNode In xNodeTable.SelectSingleNode("./Fields").ChildNodes
                                        If xNodeField.NodeType <> XmlNodeType.Comment Then
                                            FieldToTreate = xNodeField.InnerText
                                            If ADOTools.ColumnExists(ADOcnSBO, StrSchemaName, StrTableName, FieldToTreate, SBOcomp.DbServerType) = True Then

                                                ' Reads the keys and the field for rows whose field
                                                ' is neither NULL nor empty. NULLIF turns '' into
                                                ' NULL, so the single IS NOT NULL test excludes
                                                ' both. The optional filter is added with AND.
                                                rs.Open("SELECT " & strPrimaryKey & ",""" & FieldToTreate & """  from """ & StrTableName & """  WHERE " _
                                                        & " NULLIF (CAST(""" & FieldToTreate & """ as NVARCHAR(4000)),'') is not null " _
                                                        & IIf(strFiltre = "", "", " AND " & strFiltre), ADOcnSBO)
                                                Do While Not rs.EOF
                                                    ReqSQLString = CStr(rs.Fields(FieldToTreate).Value)
                                                    ' Rows whose text does not contain the old name are
                                                    ' left unchanged and produce no output.
                                                    If ADOTools.ExistsSQLObjectInReqSql(ReqSQLString, pAncienNom) Then
                                                        ReqSQLString2 = ADOTools.ReplaceSQLObjectInReqSql(ReqSQLString, pAncienNom, pNouveauNom)

                                                        'Clause where pour retrouver la ligne
                                                        ReqSQLasWhere = ""
                                                        ' Builds two row identifiers from the same key list.
                                                        ' The first is a readable label such as "Code = A1 /
                                                        ' LineId = 3" for the output files. The second is a
                                                        ' clause such as " WHERE Cast("Code" as
                                                        ' nvarchar(200)) = 'A1' AND Cast("LineId" as
                                                        ' nvarchar(200)) = '3'" that matches the row using
                                                        ' the same cast as the SELECT.
                                                        OBtoReplace = " WHERE "
                                                        For i As Integer = 0 To strPrimaryKeys.Length - 1
                                                            If i > 0 Then
                                                                ReqSQLasWhere += " / "
                                                                OBtoReplace += " AND "
                                                            End If
                                                            Dim strColPrim As String = strPrimaryKeys(i).Trim
                                                            ReqSQLasWhere += strColPrim & " = " & rs.Fields(strColPrim).Value
                                                            OBtoReplace += "Cast(""" & strPrimaryKeys(i).Trim & """ as nvarchar(200)) = '" & IXVINOR_ClassLib.Objets.StrClean(rs.Fields(strColPrim).Value.ToString) & "'"
                                                        Next

                                                        ' The backup file keeps the original column text
                                                        ' under its readable key label, so the value can be
                                                        ' restored by hand.
                                                        If pFichierSauvegardeObjetsAutres <> "" Then
                                                            IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegardeObjetsAutres, "--" & ReqSQLasWhere & vbCrLf & ReqSQLString & vbCrLf, True, False)
                                                        End If

                                                        ' The new text goes through StrClean and is placed
                                                        ' inside single quotes. The table name is
                                                        ' unqualified, so the statement depends on the
                                                        ' database selected earlier.
                                                        strSQL = "UPDATE """ & StrTableName & """ SET """ & FieldToTreate & """= '" & IXVINOR_ClassLib.Objets.StrClean(ReqSQLString2) & "' " _
                                                            & OBtoReplace
                                                        ' The copy-script file receives the exact UPDATE
                                                        ' that is about to run, preceded by the readable key
                                                        ' label as a SQL comment.
                                                        If pFichierCopieScriptDestinationAutres <> "" Then
                                                            IXVINOR_ClassLib.Objets.FileWrite(pFichierCopieScriptDestinationAutres, "--" & ReqSQLasWhere & vbCrLf & strSQL & vbCrLf, True, False)
                                                        End If

                                                        ' Each matching row is updated as soon as it is
                                                        ' found, while the recordset over the same table is
                                                        ' still open on the same connection.
                                                        ADOcnSBO.Execute(strSQL)

                                                    End If
                                                    rs.MoveNext()
                                                Loop
                                                ' Closing here lets the next field reuse the same
                                                ' recordset object.
                                                rs.Close()
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            'on revient à la base d'origine
            ADOcnSBO.Execute(IIf(SBOcomp.DbServerType <> SAPbobsCOM.BoDataServerTypes.dst_HANADB, "USE [" & SBOcomp.CompanyDB & "];" & vbCrLf, "SET SCHEMA """ & SBOcomp.CompanyDB & """"))

        End Sub

        ''' <summary>
        ''' Recherche et exporte les paramètres utilisés par les objets SQL fournis en entrées
        ''' </summary>
        ''' <param name="pSQLObjects">Tableau de nom d'objets SQL</param>
        ''' <param name="pFichierSauvegarde">Chemin d'accès pour fichier de sauvegarde des paramètres</param>
        Public Shared Sub ExportParamsUsedBySQLObjects(ByVal pSQLObjects() As String, ByVal pFichierSauvegarde As String)

            ' Checked first, as in RenameSQLObject, because both phases below read through SBOcomp
            ' and ADOcnSBO.
            VerifCnx()

            ' Headers and entries are written only when a file path is given. With an empty path
            ' the scan still runs but produces no output.
            If pFichierSauvegarde <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegarde, "-- ********************  USERQUERIES ***************************" & vbCrLf, True, False)
            End If

            Dim ReqSQLString As String
            Using B1DiApp = New DI.BusinessObjectManager()

                Dim oRecordset As SAPbobsCOM.Recordset = B1DiApp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Same query as in RenameSQLObject. The results are read only, and no query is
                ' overwritten.
                oRecordset.DoQuery("SELECT T0.""IntrnalKey"",  T0.""QName"" , T1.""CatName"",  T0.""QName"" , T0.""QString""  from OUQR T0 Inner JOIN OQCN T1 on T0.""QCategory"" = T1.""CategoryId"" ORDER BY T1.""CatName""")

                Do While Not oRecordset.EoF
                    ReqSQLString = CStr(oRecordset.Fields.Item("QString").Value)
                    ' Checks the query against each requested object name and stops at the first
                    ' match, so a query that uses several listed objects is written only once.
                    ' With an empty array nothing matches and only the headers are written.
                    For i As Integer = 0 To pSQLObjects.Length - 1
                        If ADOTools.ExistsSQLObjectInReqSql(ReqSQLString, pSQLObjects(i)) Then
                            If pFichierSauvegarde <> "" Then
                                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegarde, "--Catégorie : " & oRecordset.Fields.Item("CatName").Value.ToString & " / Requête : " & oRecordset.Fields.Item("QName").Value.ToString & vbCrLf & ReqSQLString & vbCrLf, True, False)
                            Else
                                Exit For
                            End If
                            Exit For
                        End If
                    Next
                    oRecordset.MoveNext()
                Loop
            End Using

            If pFichierSauvegarde <> "" Then
                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegarde, "-- ********************  REQSQL IN FIELDS ***************************" & vbCrLf, True, False)
            End If

            ' Uses the same scope file and the same database, table and column traversal as
            ' RenameSQLObject. No UPDATE is issued, and the database switch is not written to the
            ' file.
            Dim rs As New ADODB.Recordset
            Dim MyXmlDoc As XmlDocument

            'XML de paramétrage
            MyXmlDoc = New XmlDocument
            MyXmlDoc.Load(My.Application.Info.DirectoryPath & "\RenameSQLObjectScope.xml")
            'Parcours des bases à controller 
            For Each xNodeDB As XmlNode In MyXmlDoc.DocumentElement.ChildNodes

                If xNodeDB.NodeType <> XmlNodeType.Comment Then
                    Dim StrDBName As String
                    Dim StrSchemaName As String
                    StrDBName = xNodeDB.SelectSingleNode("./Name").InnerText
                    StrSchemaName = xNodeDB.SelectSingleNode("./Name").InnerText
                    If StrDBName <> "SBO" Then
                        StrSchemaName = StrDBName
                    Else
                        StrSchemaName = SBOcomp.CompanyDB
                    End If
                    If ADOTools.DataBaseExists(ADOcnSBO, StrSchemaName, SBOcomp.DbServerType) = True Then

                        'Positionnement sur la bonne base
                        Dim BaseSel As String = IIf(SBOcomp.DbServerType <> SAPbobsCOM.BoDataServerTypes.dst_HANADB, "USE [" & StrSchemaName & "];", "SET SCHEMA """ & StrSchemaName & """")
                        ' The shared connection's current database still changes here, and the
                        ' final statement switches it back to the company database.
                        ADOcnSBO.Execute(BaseSel)
                        Dim StrTableName As String
                        'Parcours des tables à traiter
                        For Each xNodeTable As XmlNode In xNodeDB.SelectSingleNode("./Tables").ChildNodes
                            If xNodeTable.NodeType <> XmlNodeType.Comment Then
                                StrTableName = xNodeTable.SelectSingleNode("./Name").InnerText
                                If ADOTools.TableExists(ADOcnSBO, StrSchemaName, StrTableName, SBOcomp.DbServerType) = True Then

                                    Dim strPrimaryKey As String = "Code"
                                    Dim strFiltre As String = ""
                                    Try
                                        strPrimaryKey = xNodeTable.SelectSingleNode("./PrimaryKeys").InnerText
                                    Catch ex As Exception
                                        strPrimaryKey = "Code"
                                    End Try
                                    Try
                                        strFiltre = xNodeTable.SelectSingleNode("./Filtre").InnerText
                                    Catch ex As Exception
                                        strFiltre = ""
                                    End Try
                                    ' Same $[DB] substitution and key handling as in
                                    ' RenameSQLObject, so both methods select exactly the same
                                    ' rows.
                                    strFiltre = strFiltre.Replace("$[" & "DB" & "]", "'" & IXVINOR_ClassLib.Objets.StrClean(SBOcomp.CompanyDB) & "'")
                                    Dim strPrimaryKeys() As String = strPrimaryKey.Split(",")
                                    strPrimaryKey = ""
                                    For i As Integer = 0 To strPrimaryKeys.Length - 1
                                        If i > 0 Then
                                            strPrimaryKey += ","
                                        End If
                                        strPrimaryKey += "Cast(""" & strPrimaryKeys(i).Trim & """ as nvarchar(200)) as """ & strPrimaryKeys(i).Trim & """"
                                    Next
                                    Dim StrFieldName As String
                                    Dim ReqSQLasWhere As String
                                    For Each xNodeField As XmlNode In xNodeTable.SelectSingleNode("./Fields").ChildNodes
                                        If xNodeField.NodeType <> XmlNodeType.Comment Then
                                            StrFieldName = xNodeField.InnerText
                                            If ADOTools.ColumnExists(ADOcnSBO, StrSchemaName, StrTableName, StrFieldName, SBOcomp.DbServerType) = True Then
                                                ' Only non-null, non-empty values of the field are
                                                ' read, narrowed by the optional filter.
                                                rs.Open("SELECT " & strPrimaryKey & ",""" & StrFieldName & """  from """ & StrTableName & """ WHERE " _
                                                        & " NULLIF (CAST(""" & StrFieldName & """ as NVARCHAR(4000)),'') is not null " _
                                                        & IIf(strFiltre = "", "", " AND " & strFiltre), ADOcnSBO)
                                                Do While Not rs.EOF
                                                    ReqSQLString = CStr(rs.Fields(StrFieldName).Value)
                                                    ' The object loop uses i, so the key loop inside it
                                                    ' uses j. Each matching row is written once, for the
                                                    ' first listed object found in its text.
                                                    For i As Integer = 0 To pSQLObjects.Length - 1
                                                        If ADOTools.ExistsSQLObjectInReqSql(ReqSQLString, pSQLObjects(i)) Then
                                                            'Clause where pour retrouver la ligne
                                                            ReqSQLasWhere = ""
                                                            ' Builds only the readable key label, for example
                                                            ' "Code = A1 / LineId = 3". This method never needs
                                                            ' the WHERE clause used for updates.
                                                            For j As Integer = 0 To strPrimaryKeys.Length - 1
                                                                If j > 0 Then
                                                                    ReqSQLasWhere += " / "
                                                                End If
                                                                Dim strColPrim As String = strPrimaryKeys(j).Trim
                                                                ReqSQLasWhere += strColPrim & " = " & rs.Fields(strColPrim).Value
                                                            Next
                                                            ' With no file path both branches leave the loop, so
                                                            ' an empty path makes the whole column scan produce
                                                            ' nothing.
                                                            If pFichierSauvegarde = "" Then
                                                                Exit For
                                                            Else
                                                                IXVINOR_ClassLib.Objets.FileWrite(pFichierSauvegarde, "--" & ReqSQLasWhere & vbCrLf & ReqSQLString & vbCrLf, True, False)
                                                            End If
                                                            Exit For
                                                        End If
                                                    Next
                                                    rs.MoveNext()
                                                Loop
                                                rs.Close()
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            'on revient à la base d'origine
            ADOcnSBO.Execute(IIf(SBOcomp.DbServerType <> SAPbobsCOM.BoDataServerTypes.dst_HANADB, "USE [" & SBOcomp.CompanyDB & "];" & vbCrLf, "SET SCHEMA """ & SBOcomp.CompanyDB & """"))

        End Sub


    End Class

    Partial Public Class ParamsStdO1


        ''' <summary>
        ''' vérifie si le l'objet ECOTAXE a été créé OU les UDT DEEE OU les UDT SORECOP 
        ''' </summary>
        ''' <param name="pPromptforSelection">Prompt affiché à l'utilisateur</param>
        Public Shared Function CheckInstall_DEEESORECOP_OR_ECOTAXEV2(ByVal pPromptforSelection As Boolean, pmodeInstal As clsEcotaxe.en_EcotaxeManagement, Optional ByVal pForceInstall As Boolean = False) As Boolean

            ' The mode starts as the value passed in and is used as it is unless
            ' pPromptforSelection is set.
            Dim mode As clsEcotaxe.en_EcotaxeManagement = pmodeInstal
            'Prompt utilisateur de modification du mode de travail 
            If pPromptforSelection Then
                'Liaison avec l'objet ECOTAXE
                mode = clsEcotaxe.GetEcotaxeManagementInCompany(SBOcomp)
                ' When prompting is requested, the mode stored in the company is read first. The
                ' user is asked only if that mode is not Ecotaxe_UDO. An exception from the prompt
                ' is swallowed and leaves the mode read from the company.
                If mode <> clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO Then
                    Try
                        'Prompt utilisateur
                        mode = clsEcotaxe.PromptEcotaxeManagement(SBOcomp.CompanyDB)
                    Catch ex As Exception
                        'Sécurité 
                    End Try
                End If
            End If

            ' Starts at False and is ORed with each check's result, so the function returns True
            ' as soon as any check run returns True.
            Dim ReturnErrorInstall As Boolean = False
            ' Any mode other than the two handled cases runs no check and returns False.
            Select Case mode
                Case clsEcotaxe.en_EcotaxeManagement.DEEE_SORECOP_UDT

                    ' VB's Or does not short-circuit, and each check is a separate statement
                    ' anyway, so CheckInstallSORECOP runs even when CheckInstallDEEE has already
                    ' returned True.
                    ReturnErrorInstall = ReturnErrorInstall Or CheckInstallDEEE()
                    ReturnErrorInstall = ReturnErrorInstall Or CheckInstallSORECOP()


                Case clsEcotaxe.en_EcotaxeManagement.Ecotaxe_UDO
                    ' pForceInstall is used only on this path. The DEEE and SORECOP checks take no
                    ' arguments.
                    ReturnErrorInstall = ReturnErrorInstall Or clsEcotaxe.CheckInstall(pForceInstall, False)
            End Select

            Return ReturnErrorInstall
        End Function


    End Class


End Class
