' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the Company object. The company
' database is a PostgreSQL schema named CompanyDB on the server given, reached through the
' HANA-on-PostgreSQL code of the ADODB stand-in. Statements run on the company's one connection;
' StartTransaction opens a real database transaction on it.
Imports System.Runtime.InteropServices
Imports Npgsql

Public Interface ICompany
    Property Server As String
    Property CompanyDB As String
    Property UserName As String
    Property Password As String
    Property DbServerType As BoDataServerTypes
    Property DbUserName As String
    Property DbPassword As String
    Property UseTrusted As Boolean
    Property LicenseServer As String
    Property language As BoSuppLangs
    Property XmlExportType As BoXmlExportTypes
    Property XMLAsString As Boolean
    ReadOnly Property Connected As Boolean
    ReadOnly Property CompanyName As String
    ReadOnly Property Version As Integer
    ReadOnly Property InTransaction As Boolean
    ReadOnly Property UserTables As UserTables
    Function Connect() As Integer
    Sub Disconnect()
    Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
    Function GetLastErrorCode() As Integer
    Function GetLastErrorDescription() As String
    Sub StartTransaction()
    Sub EndTransaction(ByVal endType As BoWfTransOpt)
    Function GetBusinessObject(ByVal [Object] As BoObjectTypes) As Object
    Function GetBusinessObjectFromXML(ByVal FileName As String, ByVal Index As Integer) As Object
    Function GetNewObjectKey() As String
    Function GetCompanyService() As CompanyService
    Function GetContextCookie() As String
    Function SetSboLoginContext(ByVal contextCookie As String) As Integer
End Interface

<CoClass(GetType(CompanyClass))>
Public Interface Company
    Inherits ICompany
End Interface

''' <summary>
''' The rows a statement returned: column names, PostgreSQL type names and values.
''' </summary>
Friend Class QueryResult
    Public Names As New List(Of String)
    Public TypeNames As New List(Of String)
    Public Rows As New List(Of Object())
End Class

Public Class CompanyClass
    Inherits ComObject
    Implements Company

    ' Error codes given back by the DI API.
    Friend Const ErrGeneral As Integer = -1
    Friend Const ErrNotConnected As Integer = -1101
    Friend Const ErrConnect As Integer = -111
    Friend Const ErrNotFound As Integer = -2028
    Friend Const ErrStatement As Integer = -10

    Private Db As NpgsqlConnection
    Private Tx As NpgsqlTransaction
    Private LastErrorCode As Integer
    Private LastErrorDescription As String = ""
    Private NewObjectKey As String = ""
    Private Cookie As String = Nothing

    Public Sub New()
        ' The code releases every DI object with Marshal.ReleaseComObject (see ADODB.ComRelease).
        ADODB.ComRelease.Install()
    End Sub

    Public Property Server As String = "" Implements ICompany.Server
    Public Property CompanyDB As String = "" Implements ICompany.CompanyDB
    Public Property UserName As String = "" Implements ICompany.UserName
    Public Property Password As String = "" Implements ICompany.Password
    Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_HANADB Implements ICompany.DbServerType
    Public Property DbUserName As String = "" Implements ICompany.DbUserName
    Public Property DbPassword As String = "" Implements ICompany.DbPassword
    Public Property UseTrusted As Boolean Implements ICompany.UseTrusted
    Public Property LicenseServer As String = "" Implements ICompany.LicenseServer
    Public Property language As BoSuppLangs = BoSuppLangs.ln_French Implements ICompany.language
    Public Property XmlExportType As BoXmlExportTypes Implements ICompany.XmlExportType
    Public Property XMLAsString As Boolean Implements ICompany.XMLAsString

    Public ReadOnly Property Connected As Boolean Implements ICompany.Connected
        Get
            Return Db IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Connects to the company database. The database logon is DbUserName / DbPassword, or, when
    ''' they are left empty as a UI session leaves them, the server's own logon given by the
    ''' settings SBO_DBUSERNAME / SBO_DBPASSWORD. The schema and the SAP tables are created on the
    ''' first connection to a company.
    ''' </summary>
    Public Function Connect() As Integer Implements ICompany.Connect
        Try
            If Connected Then Disconnect()
            If String.IsNullOrEmpty(CompanyDB) Then Return SetError(ErrConnect, "Connexion - Base de données de la société non renseignée")
            Dim dbUser As String = If(String.IsNullOrEmpty(DbUserName), Environment.GetEnvironmentVariable("SBO_DBUSERNAME"), DbUserName)
            Dim dbPass As String = If(String.IsNullOrEmpty(DbUserName), Environment.GetEnvironmentVariable("SBO_DBPASSWORD"), DbPassword)
            If String.IsNullOrEmpty(dbUser) Then Return SetError(ErrConnect, "Connexion - Utilisateur de la base de données non renseigné")
            Dim cn As NpgsqlConnection = ADODB.HanaOnPostgres.OpenConnection(Server, dbUser, dbPass, CompanyDB)
            Try
                Catalogue.Prepare(cn, CompanyDB)
            Catch
                cn.Dispose()
                Throw
            End Try
            Db = cn
            Return SetError(0, "")
        Catch ex As Exception
            Return SetError(ErrConnect, "Connexion - " & ex.Message)
        End Try
    End Function

    Public Sub Disconnect() Implements ICompany.Disconnect
        If Tx IsNot Nothing Then
            Tx.Rollback()
            Tx = Nothing
        End If
        If Db IsNot Nothing Then
            Db.Dispose()
            Db = Nothing
        End If
    End Sub

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String) Implements ICompany.GetLastError
        errCode = LastErrorCode
        errMsg = LastErrorDescription
    End Sub

    Public Function GetLastErrorCode() As Integer Implements ICompany.GetLastErrorCode
        Return LastErrorCode
    End Function

    Public Function GetLastErrorDescription() As String Implements ICompany.GetLastErrorDescription
        Return LastErrorDescription
    End Function

    ''' <summary>
    ''' Records the result of the last operation and gives back its code (0 = success).
    ''' </summary>
    Friend Function SetError(code As Integer, description As String) As Integer
        LastErrorCode = code
        LastErrorDescription = description
        Return code
    End Function

    Public ReadOnly Property CompanyName As String Implements ICompany.CompanyName
        Get
            Return CStr(ScalarOrDefault("SELECT ""CompnyName"" FROM ""OADM""", ""))
        End Get
    End Property

    ''' <summary>
    ''' The version of the company database, kept in CINF as SAP B1 keeps it.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements ICompany.Version
        Get
            Return CInt(ScalarOrDefault("SELECT ""Version"" FROM ""CINF""", 0))
        End Get
    End Property

    Public ReadOnly Property UserTables As UserTables Implements ICompany.UserTables
        Get
            Return New UserTablesClass(Me)
        End Get
    End Property

#Region "Transactions"
    Public ReadOnly Property InTransaction As Boolean Implements ICompany.InTransaction
        Get
            Return Tx IsNot Nothing
        End Get
    End Property

    Public Sub StartTransaction() Implements ICompany.StartTransaction
        CheckConnected()
        If Tx IsNot Nothing Then Throw New COMException("Une transaction est déjà en cours", ErrGeneral)
        Tx = Db.BeginTransaction()
    End Sub

    Public Sub EndTransaction(ByVal endType As BoWfTransOpt) Implements ICompany.EndTransaction
        If Tx Is Nothing Then Throw New COMException("Aucune transaction en cours", ErrGeneral)
        Try
            If endType = BoWfTransOpt.wf_Commit Then Tx.Commit() Else Tx.Rollback()
        Finally
            Tx = Nothing
        End Try
    End Sub
#End Region

#Region "Statements"
    Private Sub CheckConnected()
        If Db Is Nothing Then Throw New COMException("Vous n'êtes pas connecté à une société", ErrNotConnected)
    End Sub

    ''' <summary>
    ''' Runs one statement on the company schema and gives back the rows of its first result. The
    ''' arguments are the statement's parameters @p0, @p1... Inside a transaction a failing
    ''' statement is undone alone, as in HANA, and the transaction goes on.
    ''' </summary>
    Friend Function Run(sql As String, ParamArray args() As Object) As QueryResult
        CheckConnected()
        If Tx Is Nothing Then Return RunOnce(sql, args)
        RunOnce("SAVEPOINT sbo_statement", {})
        Try
            Run = RunOnce(sql, args)
            RunOnce("RELEASE SAVEPOINT sbo_statement", {})
        Catch
            RunOnce("ROLLBACK TO SAVEPOINT sbo_statement", {})
            Throw
        End Try
    End Function

    Private Function RunOnce(sql As String, args() As Object) As QueryResult
        Dim result As New QueryResult
        Using cmd As New NpgsqlCommand(sql, Db, Tx)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("p" & i.ToString, If(args(i), DBNull.Value))
            Next
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then
                        For i As Integer = 0 To rd.FieldCount - 1
                            result.Names.Add(rd.GetName(i))
                            result.TypeNames.Add(rd.GetDataTypeName(i))
                        Next
                        While rd.Read()
                            Dim row(rd.FieldCount - 1) As Object
                            rd.GetValues(row)
                            result.Rows.Add(row)
                        End While
                        Exit Do
                    End If
                Loop While rd.NextResult()
            End Using
        End Using
        Return result
    End Function

    Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim r As QueryResult = Run(sql, args)
        If r.Rows.Count = 0 OrElse r.Rows(0)(0) Is DBNull.Value Then Return Nothing
        Return r.Rows(0)(0)
    End Function

    Private Function ScalarOrDefault(sql As String, dflt As Object) As Object
        Dim v As Object = Scalar(sql)
        Return If(v, dflt)
    End Function

    ''' <summary>
    ''' Runs work under a lock on the company (same key for every process), so that two sessions
    ''' do not take the same new key or change the same catalogue at once.
    ''' </summary>
    Friend Function Locked(Of T)(work As Func(Of T)) As T
        CheckConnected()
        ' All of the work is undone when part of it fails, inside the caller's transaction too.
        Dim own As Boolean = Tx Is Nothing
        If own Then Tx = Db.BeginTransaction() Else RunOnce("SAVEPOINT sbo_object", {})
        Try
            Run("SELECT pg_advisory_xact_lock(hashtext(@p0))", "SBO:" & CompanyDB)
            Locked = work()
            If own Then Tx.Commit() Else RunOnce("RELEASE SAVEPOINT sbo_object", {})
        Catch
            If own Then Tx.Rollback() Else RunOnce("ROLLBACK TO SAVEPOINT sbo_object", {})
            Throw
        Finally
            If own Then Tx = Nothing
        End Try
    End Function

    ' Columns of the company's tables (name -> PostgreSQL type), read once; metadata objects
    ' that change a table forget them.
    Private ReadOnly Columns As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))(StringComparer.Ordinal)

    Private Function ColumnsOf(table As String) As List(Of KeyValuePair(Of String, String))
        Dim cols As List(Of KeyValuePair(Of String, String)) = Nothing
        If Not Columns.TryGetValue(table, cols) Then
            Dim r As QueryResult = Run("SELECT column_name::varchar, data_type::varchar FROM information_schema.columns WHERE table_schema = @p0 AND table_name = @p1 ORDER BY ordinal_position", CompanyDB, table)
            cols = r.Rows.Select(Function(row) New KeyValuePair(Of String, String)(CStr(row(0)), CStr(row(1)))).ToList()
            Columns(table) = cols
        End If
        Return cols
    End Function

    Friend Function TableColumns(table As String) As List(Of String)
        Return ColumnsOf(table).Select(Function(c) c.Key).ToList()
    End Function

    ''' <summary>
    ''' The user fields (U_x columns) of a table, with their DI types.
    ''' </summary>
    Friend Function UserColumns(table As String) As List(Of KeyValuePair(Of String, BoFieldTypes))
        If Not Connected Then Return New List(Of KeyValuePair(Of String, BoFieldTypes))
        Return ColumnsOf(table).Where(Function(c) c.Key.StartsWith("U_")).Select(Function(c) New KeyValuePair(Of String, BoFieldTypes)(c.Key, RecordsetClass.FieldTypeOf(c.Value))).ToList()
    End Function

    ''' <summary>
    ''' Inserts a row given as values of any kind (text included), each turned into its column's
    ''' type; columns the table lacks are refused.
    ''' </summary>
    Friend Sub InsertValues(table As String, row As Dictionary(Of String, Object))
        Dim cols As List(Of KeyValuePair(Of String, String)) = ColumnsOf(table)
        Dim names As New List(Of String)
        Dim args As New List(Of Object)
        For Each kv In row
            Dim c As KeyValuePair(Of String, String) = cols.FirstOrDefault(Function(x) String.Equals(x.Key, kv.Key, StringComparison.OrdinalIgnoreCase))
            If c.Key Is Nothing Then Throw New ArgumentException("Colonne " & kv.Key & " introuvable dans la table " & table)
            names.Add(Q(c.Key))
            args.Add(ToColumnType(kv.Value, c.Value))
        Next
        Run("INSERT INTO " & Q(table) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i.ToString)) & ")", args.ToArray())
    End Sub

    Private Shared Function ToColumnType(value As Object, pgType As String) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
        Dim text As String = TryCast(value, String)
        Select Case RecordsetClass.FieldTypeOf(pgType)
            Case BoFieldTypes.db_Numeric
                If text IsNot Nothing Then Return If(text.Trim() = "", CObj(DBNull.Value), CObj(CInt(ParseNumber(text))))
                Return Convert.ToInt32(value)
            Case BoFieldTypes.db_Float
                If text IsNot Nothing Then Return If(text.Trim() = "", CObj(DBNull.Value), CObj(CDec(ParseNumber(text))))
                Return Convert.ToDecimal(value)
            Case BoFieldTypes.db_Date
                If text IsNot Nothing Then Return If(text.Trim() = "", CObj(DBNull.Value), DataObject.FromText(text, GetType(Date)))
                Return Convert.ToDateTime(value)
            Case Else
                Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' A number written the local way (12,5) or the invariant way (12.5).
    ''' </summary>
    Private Shared Function ParseNumber(text As String) As Double
        Dim t As String = text.Trim()
        If t.Contains(",") AndAlso Not t.Contains(".") Then t = t.Replace(",", ".")
        Return Double.Parse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Sub ForgetColumns()
        Columns.Clear()
    End Sub

    ''' <summary>
    ''' Quotes a table or column name for the statements the stand-in builds.
    ''' </summary>
    Friend Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function
#End Region

#Region "Business objects"
    Public Function GetBusinessObject(ByVal [Object] As BoObjectTypes) As Object Implements ICompany.GetBusinessObject
        Select Case [Object]
            Case BoObjectTypes.BoRecordset : Return New RecordsetClass(Me)
            Case BoObjectTypes.BoBridge : Return New SBObobClass(Me)
            Case BoObjectTypes.oUserTables : Return New UserTablesMDClass(Me)
            Case BoObjectTypes.oUserFields : Return New UserFieldsMDClass(Me)
            Case BoObjectTypes.oUserKeys : Return New UserKeysMDClass(Me)
            Case BoObjectTypes.oUserObjectsMD : Return New UserObjectsMDClass(Me)
            Case BoObjectTypes.oBusinessPartners : Return New BusinessPartnersClass(Me)
            Case BoObjectTypes.oServiceContracts : Return New ServiceContractsClass(Me)
            Case BoObjectTypes.oCustomerEquipmentCards : Return New CustomerEquipmentCardsClass(Me)
            Case BoObjectTypes.oUserQueries : Return New UserQueriesClass(Me)
            Case BoObjectTypes.oQueryCategories : Return New QueryCategoriesClass(Me)
            Case BoObjectTypes.oFormattedSearches : Return New FormattedSearchesClass(Me)
            Case BoObjectTypes.oUserPermissionTree : Return New UserPermissionTreeClass(Me)
            Case BoObjectTypes.oMessages : Return New MessagesClass(Me)
        End Select
        If DocumentsClass.TablePrefix.ContainsKey([Object]) Then Return New DocumentsClass(Me, [Object])
        Throw New COMException("Type d'objet non géré : " & [Object].ToString, ErrGeneral)
    End Function

    ''' <summary>
    ''' Builds the object an XML (a string when XMLAsString, otherwise a file) describes: its type
    ''' is read in BOM/BO/AdmInfo/Object, its values in the rest, as Browser.ReadXml reads them.
    ''' </summary>
    Public Function GetBusinessObjectFromXML(ByVal FileName As String, ByVal Index As Integer) As Object Implements ICompany.GetBusinessObjectFromXML
        Dim doc As Xml.XmlDocument = LoadXml(FileName)
        Dim bo As Xml.XmlNode = doc.SelectNodes("/BOM/BO")(Index)
        Dim objectText As String = bo.SelectSingleNode("AdmInfo/Object").InnerText.Trim()
        Dim objectType As BoObjectTypes
        If IsNumeric(objectText) Then
            objectType = CType(CInt(objectText), BoObjectTypes)
        Else
            objectType = CType([Enum].Parse(GetType(BoObjectTypes), objectText, True), BoObjectTypes)
        End If
        Dim o As BusinessObject = CType(GetBusinessObject(objectType), BusinessObject)
        o.ReadXmlNode(bo)
        Return o
    End Function

    ''' <summary>
    ''' Reads an XML given as text when XMLAsString is set, otherwise as a file name.
    ''' </summary>
    Friend Function LoadXml(xmlOrFile As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        If XMLAsString Then doc.LoadXml(xmlOrFile) Else doc.Load(xmlOrFile)
        Return doc
    End Function

    Public Function GetNewObjectKey() As String Implements ICompany.GetNewObjectKey
        Return NewObjectKey
    End Function

    Friend Sub SetNewObjectKey(key As String)
        NewObjectKey = key
    End Sub

    Public Function GetCompanyService() As CompanyService Implements ICompany.GetCompanyService
        Return New CompanyServiceClass(Me)
    End Function
#End Region

#Region "Logon from a UI session"
    ''' <summary>
    ''' Starts a single sign-on: the cookie is given to the UI company's GetConnectionContext.
    ''' </summary>
    Public Function GetContextCookie() As String Implements ICompany.GetContextCookie
        Cookie = Guid.NewGuid().ToString("N")
        Return Cookie
    End Function

    ''' <summary>
    ''' Takes the logon of the UI session: ';'-separated key=value pairs naming the company
    ''' properties (Server, CompanyDB, UserName, Password, DbServerType...), for the cookie this
    ''' company gave.
    ''' </summary>
    Public Function SetSboLoginContext(ByVal contextCookie As String) As Integer Implements ICompany.SetSboLoginContext
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In contextCookie.Split(";"c)
            Dim i As Integer = pair.IndexOf("="c)
            If i > 0 Then values(pair.Substring(0, i).Trim()) = pair.Substring(i + 1)
        Next
        If Cookie Is Nothing OrElse Not values.ContainsKey("Cookie") OrElse values("Cookie") <> Cookie Then
            Return SetError(ErrGeneral, "Contexte de connexion invalide")
        End If
        For Each kv In values
            Dim p As Reflection.PropertyInfo = GetType(ICompany).GetProperty(kv.Key, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If p Is Nothing OrElse Not p.CanWrite Then Continue For
            If p.PropertyType.IsEnum Then
                p.SetValue(Me, [Enum].Parse(p.PropertyType, kv.Value, True), Nothing)
            Else
                p.SetValue(Me, Convert.ChangeType(kv.Value, p.PropertyType), Nothing)
            End If
        Next
        Return SetError(0, "")
    End Function
#End Region

End Class

''' <summary>
''' DI objects were COM objects that add-ons loaded in their own AppDomain reach by reference;
''' these are handed the same way, with the lease of a remoted object (a few minutes, renewed by
''' each call), which an extension renews for the company (clsExtensionBase.init).
''' </summary>
Public MustInherit Class ComObject
    Inherits MarshalByRefObject
End Class
