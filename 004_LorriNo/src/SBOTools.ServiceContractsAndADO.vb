' Holds two helper groups: one finds out how the DI API stores a service-contract status, and the
' other answers schema questions and runs small DDL over a shared ADO connection. Each ADO helper
' first calls VerifCnx, which opens ADOcnSBO once, and then builds a catalog query. When
' IsB1HVersion is true, that query reads the public catalog views; otherwise it reads sys.objects
' or INFORMATION_SCHEMA. An existence check is true when the query returns at least one row.
' CheckEffectiveStatut adds a throwaway contract inside a transaction, reads back its stored
' Status and always rolls back.
Imports ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools
    Partial Public Class DI
        Partial Public Class ServiceContracts


            ''' <summary>
            ''' Returns the Status value that OCTR actually stores for pStatus. If the first Add
            ''' fails, the method calls itself once with a termination date set. A second failure
            ''' throws the DI error description.
            ''' </summary>
            Private Shared Function CheckEffectiveStatut(pStatus As SAPbobsCOM.BoSvcContractStatus, Optional pWithTermination As Boolean = False) As String

                ' The transaction wraps the Add so that every exit path can roll the dummy
                ' contract back and nothing persists.
                SBOcomp.StartTransaction()
                Try
                    Dim mySC As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                    'ON VA CREER UN CONTRAT BIDON POUR QUE LE STATUT SOIT VISIBLE SUR OCTR
                    mySC.ServiceType = SAPbobsCOM.BoServiceTypes.st_Regular
                    mySC.StartDate = Now
                    mySC.EndDate = Now
                    ' The contract needs a real customer (CardType C) that is not frozen, or Add
                    ' would reject it.
                    mySC.CustomerCode = GetSelect("SELECT TOP 1 ""CardCode"" from OCRD where ""CardType""='C' and ""FrozenFor"" = 'N'")
                    mySC.ContractType = SAPbobsCOM.BoContractTypes.ct_Customer
                    mySC.Status = pStatus

                    If pWithTermination Then
                        mySC.TerminationDate = Now
                    End If

                    ' Add returns 0 on success and a nonzero error code otherwise.
                    If mySC.Add() <> 0 Then
                        If SBOcomp.InTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        If pWithTermination = False Then
                            ' The retry passes True, so it cannot recurse again; it either
                            ' succeeds or reaches the Throw.
                            Return CheckEffectiveStatut(pStatus, True)
                        Else
                            Throw New Exception(SBOcomp.GetLastErrorDescription)
                        End If
                    Else
                        ' The status is read before the rollback because the rollback removes the
                        ' row. CInt ensures only a number is appended to the SQL.
                        Dim sRet = GetSelect("SELECT ""Status"" from OCTR where ""ContractID"" = " & CInt(SBOcomp.GetNewObjectKey()).ToString)
                        If SBOcomp.InTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        Return sRet
                    End If

                Catch ex As Exception
                    ' The InTransaction check avoids ending a transaction that was already rolled
                    ' back before the Throw.
                    If SBOcomp.InTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Throw
                End Try

            End Function
        End Class
    End Class

    Partial Public Class ADO
        ''' <summary>
        ''' This is Nothing until the first VerifCnx call, and every helper below then reuses the
        ''' same connection.
        ''' </summary>
        Public Shared ADOcnSBO As ADODB.Connection = Nothing

        ''' <summary>
        ''' Each constant packs several table.field references separated by semicolons.
        ''' </summary>
        Private Const FieldSBO As String = "@IXVINOR_DVTC_DFEVTS.U_action;@IXVINOR_DVTC_PARAMS.U_ReqSqlInfosItem"
        Private Const FieldWebConnect As String = "Flux.PreSAPAction;Flux.PostSAPAction"
        Private Const FieldCrystalBox As String = "CRExports.EmailsSQL;CRExports.AfterScriptOnSuccess;CRExports.AfterScriptOnError"

        ''' <summary>
        ''' Opens the connection only when ADOcnSBO is Nothing. It shows a topmost bubble while
        ''' GetADOcnx runs and does not check the state of an existing connection.
        ''' </summary>
        Public Shared Sub VerifCnx()
            'UTILISATION DU FORM BULLE
            If ADOcnSBO Is Nothing Then

                Dim vProgEnCours As New frmMessageBulle
                vProgEnCours.BackgroundImageLayout = ImageLayout.Stretch
                vProgEnCours.frmMessageBulle_Load(Nothing, Nothing)
                vProgEnCours.OpaciteNominale = 128
                vProgEnCours.SetOpacite(204)
                vProgEnCours.SetInfos("Connexion ADO en cours...")
                ' Places the bubble 30 px above the bottom of the working area, centred
                ' horizontally. For example, a working area 1040 px high and a form 100 px high
                ' give Top = 910.
                vProgEnCours.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - vProgEnCours.Height - 30
                vProgEnCours.Left = (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - vProgEnCours.Width) / 2
                vProgEnCours.TopMost = True
                vProgEnCours.Show()
                vProgEnCours.Refresh()
                ' Lets the bubble paint before GetADOcnx blocks the UI thread.
                Application.DoEvents()

                ADOcnSBO = GetADOcnx()

                vProgEnCours.Close()

            End If
        End Sub

        ''' <summary>
        ''' Returns True when the catalog has a row for the name. Quotes are doubled, so O'View
        ''' becomes O''View. The sys.objects branch does not filter on pDataBaseName, so it checks
        ''' the connection's current database.
        ''' </summary>
        Public Shared Function ViewExists(pDataBaseName As String, pViewName As String) As Boolean
            Dim s As String = ""
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            VerifCnx()

            s = "select 1 from "
            If IsB1HVersion Then
                s += "public.objects " +
                     "where object_name = '" & Replace(pViewName, "'", "''") & "' " &
                     " and Schema_Name='" & Replace(pDataBaseName, "'", "''") & "' "
                s += " and Object_type ='VIEW'"
            Else
                s += "sys.objects " +
                     "where name = '" & Replace(pViewName, "'", "''") & "'  "
                ' Type V marks views in sys.objects.
                s += " and type ='V'"
            End If
            With rs
                .Open(s, ADOcnSBO)
                ViewExists = Not .EOF
                .Close()
            End With

        End Function

        ''' <summary>
        ''' Uses the same pattern as ViewExists, matching stored procedures (type P) instead.
        ''' </summary>
        Public Shared Function ProcExists(pDataBaseName As String, pProcName As String) As Boolean
            Dim s As String = ""
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            VerifCnx()

            s = "select 1 from "
            If IsB1HVersion Then
                s += "public.objects " +
                     "where object_name = '" & Replace(pProcName, "'", "''") & "' " &
                     " and Schema_Name='" & Replace(pDataBaseName, "'", "''") & "' "
                s += " and Object_type ='PROCEDURE' "
            Else
                s += "sys.objects " +
                     "where name = '" & Replace(pProcName, "'", "''") & "'  "
                s += " and type ='P' "
            End If
            With rs
                .Open(s, ADOcnSBO)
                ProcExists = Not .EOF
                .Close()
            End With

        End Function

        ''' <summary>
        ''' Treats inline table-valued (IF), scalar (FN) and multi-statement table-valued (TF)
        ''' functions as functions.
        ''' </summary>
        Public Shared Function FunctionExists(pDataBaseName As String, pProcName As String) As Boolean
            Dim s As String = ""
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            VerifCnx()

            s = "select 1 from "
            If IsB1HVersion Then
                s += "public.objects " +
                     "where object_name = '" & Replace(pProcName, "'", "''") & "' " &
                     " and Schema_Name='" & Replace(pDataBaseName, "'", "''") & "' "
                s += " and Object_type ='FUNCTION' "
            Else
                s += "sys.objects " +
                     "where name = '" & Replace(pProcName, "'", "''") & "'  "
                s += " and type  in ('IF','FN','TF')"
            End If
            With rs
                .Open(s, ADOcnSBO)
                FunctionExists = Not .EOF
                .Close()
            End With
        End Function

        ''' <summary>
        ''' On SQL Server this looks for user-defined table types (TT). The other branch instead
        ''' matches catalog objects of type TABLE.
        ''' </summary>
        Public Shared Function TableTypeExists(pDataBaseName As String, pTableTypeName As String) As Boolean
            Dim s As String = ""
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            VerifCnx()

            s = "select 1 from "
            If IsB1HVersion Then
                s += "public.objects " +
                     "where object_name = '" & Replace(pTableTypeName, "'", "''") & "' " &
                     " and Schema_Name='" & Replace(pDataBaseName, "'", "''") & "' "
                s += " and Object_type ='TABLE' "
            Else
                s += "sys.objects " +
                     "where name = '" & Replace(pTableTypeName, "'", "''") & "'  "
                s += " and  type ='TT' "
            End If
            With rs
                .Open(s, ADOcnSBO)
                TableTypeExists = Not .EOF
                .Close()
            End With
        End Function

        ''' <summary>
        ''' The function has no As clause, so its Boolean result is returned as Object. On SQL
        ''' Server the database name is used in a three-part name, with embedded double quotes
        ''' doubled: My"Db becomes "My""Db".
        ''' </summary>
        Public Shared Function TableExists(pDataBaseName As String, pTableName As String)
            Dim rs As ADODB.Recordset

            rs = New ADODB.Recordset

            VerifCnx()

            If IsB1HVersion Then
                rs.Open("SELECT 1 FROM PUBLIC.TABLES WHERE SCHEMA_NAME='" & Replace(pDataBaseName, "'", "''") & "' AND TABLE_NAME='" & Replace(pTableName, "'", "''") & "'", ADOcnSBO)
            Else
                rs.Open("SELECT 1 FROM """ & Replace(pDataBaseName, """", """""") & """.INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "'", ADOcnSBO)
            End If
            TableExists = Not rs.EOF
            rs.Close()
        End Function

        ''' <summary>
        ''' Without the cache, runs one query per call on the name cleaned by StrClean. With the
        ''' cache, loads every column name of a table once and answers later calls from memory using
        ''' the raw pColumnName. That lookup is case-sensitive under the default Dictionary
        ''' comparer.
        ''' </summary>
        Public Shared Function ColumnExists(pDataBaseName As String, pTableName As String, pColumnName As String, Optional pUseCache As Boolean = False, Optional pForceRefreshCache As Boolean = False) As Boolean
            Dim rs As ADODB.Recordset

            If pUseCache = False Then
                rs = New ADODB.Recordset

                VerifCnx()

                If IsB1HVersion Then
                    rs.Open("SELECT 1 FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Replace(pDataBaseName, "'", "''") & "' AND TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND COLUMN_NAME='" & Replace(Objets.StrClean(pColumnName, False), "'", "''") & "'", ADOcnSBO)
                Else
                    rs.Open("SELECT 1 FROM """ & Replace(pDataBaseName, """", """""") & """.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND COLUMN_NAME='" & Replace(Objets.StrClean(pColumnName, False), "'", "''") & "'", ADOcnSBO)
                End If
                ColumnExists = Not rs.EOF
                rs.Close()
            Else
                ' Static keeps this dictionary for the life of the process across all calls. It is
                ' keyed by table name only, not by database.
                Static CachedData As New Dictionary(Of String, Dictionary(Of String, String))
                Dim ColumnsList As Dictionary(Of String, String)
                ' Dropping the entry makes the lookup below miss, so the table's columns are read
                ' again.
                If pForceRefreshCache Then CachedData.Remove(pTableName)
                If CachedData.TryGetValue(pTableName, ColumnsList) Then
                    ColumnExists = ColumnsList.ContainsKey(pColumnName)
                Else
                    rs = New ADODB.Recordset
                    VerifCnx()
                    If IsB1HVersion Then
                        rs.Open("SELECT COLUMN_NAME FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Replace(pDataBaseName, "'", "''") & "' AND TABLE_NAME='" & Replace(pTableName, "'", "''") & "'", ADOcnSBO)
                    Else
                        rs.Open("SELECT COLUMN_NAME FROM """ & Replace(pDataBaseName, """", """""") & """.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "'", ADOcnSBO)
                    End If
                    ' Each column name is both key and value; only the keys are ever tested.
                    ColumnsList = New Dictionary(Of String, String)
                    While rs.EOF = False
                        ColumnsList.Add(rs.Fields(0).Value, rs.Fields(0).Value)
                        rs.MoveNext()
                    End While
                    rs.Close()
                    CachedData.Add(pTableName, ColumnsList)
                    ColumnExists = ColumnsList.ContainsKey(pColumnName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the recordset still open, so the caller reads its fields and must close it. The
        ''' aliases on the first branch give both queries the same column names. LENGTH fills both
        ''' CHARACTER_MAXIMUM_LENGTH and NUMERIC_PRECISION.
        ''' </summary>
        Public Shared Function GetColumnInfos(pDataBaseName As String, pTableName As String, pColumnName As String) As ADODB.Recordset
            Dim rs = New ADODB.Recordset
            VerifCnx()

            If IsB1HVersion Then
                rs.Open("SELECT DATA_TYPE_NAME AS DATA_TYPE, LENGTH AS CHARACTER_MAXIMUM_LENGTH, LENGTH AS  NUMERIC_PRECISION, SCALE AS NUMERIC_SCALE FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Replace(pDataBaseName, "'", "''") & "' AND TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND COLUMN_NAME='" & Replace(Objets.StrClean(pColumnName, False), "'", "''") & "'", ADOcnSBO)
            Else
                rs.Open("SELECT DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE FROM """ & Replace(pDataBaseName, """", """""") & """.INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND COLUMN_NAME='" & Replace(Objets.StrClean(pColumnName, False), "'", "''") & "'", ADOcnSBO)
            End If
            Return rs
        End Function

        ''' <summary>
        ''' Names go inside double quotes without escaping, and pType is appended verbatim, for
        ''' example NVARCHAR(50). Nothing is returned; database errors surface from Execute.
        ''' </summary>
        Public Shared Sub AddColumn(pDataBaseName As String, pTableName As String, pColumnName As String, pType As String)
            Dim s As String = ""

            VerifCnx()

            If IsB1HVersion Then
                s = "ALTER TABLE """ & pDataBaseName & """.""" & pTableName & """ ADD ( """ & pColumnName & """ " & pType & ")"
            Else
                ' The db..table form resolves the table in that database's default schema.
                s = "ALTER TABLE """ & pDataBaseName & """..""" & pTableName & """ ADD """ & pColumnName & """ " & pType
            End If
            ADOcnSBO.Execute(s)

        End Sub

        ''' <summary>
        ''' Returns RecordCount when the provider knows it. When it reports -1, as forward-only
        ''' cursors do, the count is taken by running the recordset's own query again.
        ''' </summary>
        Public Shared Function GetRecordCount(pTb As ADODB.Recordset) As Integer
            Dim rs As ADODB.Recordset
            Dim s As String


            GetRecordCount = pTb.RecordCount
            If GetRecordCount = -1 Then
                VerifCnx()
                ' For example, a Source of SELECT * FROM OITM becomes SELECT COUNT(*) FROM (SELECT
                ' * FROM OITM)v. The alias v is needed because a derived table must be named. The
                ' count reflects the data now, not when pTb was opened.
                s = "SELECT COUNT(*) FROM (" + pTb.Source + ")v"
                rs = New ADODB.Recordset
                rs.Open(s, ADOcnSBO)
                GetRecordCount = rs.Fields(0).Value
                rs.Close()
            End If
        End Function


    End Class

End Class
