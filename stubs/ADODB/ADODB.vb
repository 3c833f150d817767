' Stands in for Microsoft ADO (ADODB): the Connection, Recordset, Fields and Field objects and the
' enums the code uses, with ADO's call forms and values. PostgreSQL does the work through Npgsql;
' HANA connection strings and statements go through HanaOnPostgres. A recordset reads all its rows
' at once, like ADO's client cursor.
Imports Npgsql

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockOptimistic = 3
End Enum

Public Enum CursorLocationEnum
    adUseClient = 3
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum


Public Class [Property]
    Public Property Value As Object
End Class

Public Class Connection
    Shared Sub New()
        ComRelease.Install()
    End Sub

    Friend Cn As NpgsqlConnection
    Private Transaction As NpgsqlTransaction
    Private ReadOnly PropertyList As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

    Public Property ConnectionString As String = ""
    Public Property Provider As String = ""
    ' Every recordset here reads on the client side, whatever is asked.
    Public Property CursorLocation As CursorLocationEnum
    Public Property ConnectionTimeout As Integer = 15

    Public ReadOnly Property Properties(Name As String) As [Property]
        Get
            If Not PropertyList.ContainsKey(Name) Then PropertyList.Add(Name, New [Property])
            Return PropertyList(Name)
        End Get
    End Property

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Cn IsNot Nothing AndAlso Cn.State = ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property


    ''' <summary>
    ''' Opens with the keys of ConnectionString (key=value;...) and of Properties: SERVERNODE, Server
    ''' or Data Source for the host, UID or User ID, PWD or Password, and CS, CurrentSchema,
    ''' Initial Catalog or Database for the schema.
    ''' </summary>
    Public Sub Open()
        Dim keys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each part As String In ConnectionString.Split(";"c)
            Dim i As Integer = part.IndexOf("="c)
            If i > 0 Then keys(part.Substring(0, i).Trim()) = part.Substring(i + 1).Trim()
        Next
        For Each p As KeyValuePair(Of String, [Property]) In PropertyList
            keys(p.Key) = CStr(p.Value.Value)
        Next
        Cn = HanaOnPostgres.OpenConnection(Find(keys, "SERVERNODE", "Server", "Data Source"), Find(keys, "UID", "User ID"), Find(keys, "PWD", "Password"),
                                          Find(keys, "CS", "CurrentSchema", "Initial Catalog", "Database"), ConnectionTimeout)
    End Sub

    Private Shared Function Find(keys As Dictionary(Of String, String), ParamArray names As String()) As String
        For Each n As String In names
            If keys.ContainsKey(n) Then Return keys(n)
        Next
        Return Nothing
    End Function

    Public Function Execute(CommandText As String) As Recordset
        Execute = New Recordset
        Execute.Open(CommandText, Me)
    End Function

    Public Sub BeginTrans()
        Transaction = Cn.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        Transaction.Commit()
        Transaction = Nothing
    End Sub

    Public Sub RollbackTrans()
        Transaction.Rollback()
        Transaction = Nothing
    End Sub

    Public Sub Close()
        Cn.Close()
        Cn = Nothing
    End Sub
End Class

Public Class Recordset
    Shared Sub New()
        ComRelease.Install()
    End Sub

    Friend ReadOnly Names As New List(Of String)
    Private ReadOnly Rows As New List(Of Object())
    Private Position As Integer

    Public Sub New()
        Fields = New Fields(Me)
    End Sub

    Public Property CursorLocation As CursorLocationEnum
    Public ReadOnly Property Fields As Fields
    Public ReadOnly Property Source As String
    Public ReadOnly Property State As ObjectStateEnum

    ''' <summary>
    ''' Runs Source on the connection. A statement that returns rows leaves the recordset open on
    ''' them; any other statement (INSERT, UPDATE, DELETE, CREATE...) leaves it closed, as in ADO.
    ''' </summary>
    Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                    Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
        Close()
        _Source = Source
        Dim sql As String = HanaOnPostgres.FixStatement(Source)
        ' ADO serialises the calls made on one connection from several threads.
        SyncLock ActiveConnection
            Try
                Read(sql, ActiveConnection.Cn)
            Catch ex As PostgresException When ex.SqlState = "42804" AndAlso HanaOnPostgres.NestUnions(sql) <> sql
                ' UNION column types that PostgreSQL settles before seeing every branch.
                Read(HanaOnPostgres.NestUnions(sql), ActiveConnection.Cn)
            End Try
        End SyncLock
    End Sub

    Friend Sub Read(sql As String, cn As NpgsqlConnection, Optional values As List(Of Parameter) = Nothing)
        Using cmd As New NpgsqlCommand(sql, cn)
            If values IsNot Nothing Then
                For Each p As Parameter In values
                    cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, If(p.Value, DBNull.Value))
                Next
            End If
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then ReadRows(rd)
            End Using
        End Using
    End Sub

    Private Sub ReadRows(rd As NpgsqlDataReader)
        For i As Integer = 0 To rd.FieldCount - 1
            Names.Add(rd.GetName(i))
        Next
        While rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            ' ADO gives a TIME column as a Date on 30/12/1899.
            For i As Integer = 0 To values.Length - 1
                If TypeOf values(i) Is TimeSpan Then values(i) = New DateTime(1899, 12, 30).Add(CType(values(i), TimeSpan))
            Next
            Rows.Add(values)
        End While
        _State = ObjectStateEnum.adStateOpen
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= Rows.Count
        End Get
    End Property


    Public ReadOnly Property RecordCount As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        Position += 1
    End Sub


    Public Sub Close()
        Names.Clear()
        Rows.Clear()
        Position = 0
        _State = ObjectStateEnum.adStateClosed
    End Sub

    Friend Function Value(index As Integer) As Object
        If EOF Then Throw New InvalidOperationException("BOF ou EOF est égal à True ou l'enregistrement actuel a été supprimé. L'opération demandée nécessite un enregistrement actuel.")
        Return Rows(Position)(index)
    End Function
End Class

Public Class RecordsetClass
    Inherits Recordset
End Class

Public Class Fields
    Private ReadOnly Recordset As Recordset

    Friend Sub New(pRecordset As Recordset)
        Recordset = pRecordset
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Recordset.Names.Count
        End Get
    End Property

    ''' <summary>
    ''' A field by position or by name; names are matched without regard to case, as in ADO.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Dim i As Integer
            If TypeOf Index Is String Then
                i = Recordset.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Else
                i = CInt(Index)
            End If
            If i < 0 OrElse i >= Count Then Throw New ArgumentException("Impossible de trouver l'élément dans la collection correspondant au nom ou à la référence ordinale demandé : " & CStr(Index))
            Return New Field(Recordset, i)
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly Recordset As Recordset
    Private ReadOnly Index As Integer

    Friend Sub New(pRecordset As Recordset, pIndex As Integer)
        Recordset = pRecordset
        Index = pIndex
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Recordset.Names(Index)
        End Get
    End Property

    ''' <summary>The value in the current row; DBNull for NULL.</summary>
    Public ReadOnly Property Value As Object
        Get
            Return Recordset.Value(Index)
        End Get
    End Property
End Class
