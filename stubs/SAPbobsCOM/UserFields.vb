' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the UserFields of a DI object (its
' U_x columns), and the user tables reached through Company.UserTables.
Imports System.Runtime.InteropServices

Public Interface IUserFields
    ReadOnly Property Fields As Fields
End Interface

Public Interface UserFields
    Inherits IUserFields
End Interface

Public Class UserFieldsClass
    Inherits ComObject
    Implements UserFields, IFieldSource

    Private ReadOnly Owner As DataObject

    Friend Sub New(owner As DataObject)
        Me.Owner = owner
    End Sub

    Public ReadOnly Property Fields As Fields Implements IUserFields.Fields
        Get
            Return New FieldsClass(Me)
        End Get
    End Property

    Private Function FieldCount() As Integer Implements IFieldSource.FieldCount
        Return Owner.UserValues.Count
    End Function

    Private Function FieldName(index As Integer) As String Implements IFieldSource.FieldName
        Return Owner.UserValues.Keys(index)
    End Function

    Private Function FieldType(index As Integer) As BoFieldTypes Implements IFieldSource.FieldType
        Return Owner.UserTypes(FieldName(index))
    End Function

    Private Function GetFieldValue(index As Integer) As Object Implements IFieldSource.GetFieldValue
        Return RecordsetClass.SboValue(Owner.UserValues(FieldName(index)), FieldType(index))
    End Function

    Private Function FieldIsNull(index As Integer) As Boolean Implements IFieldSource.FieldIsNull
        Dim v As Object = Owner.UserValues(FieldName(index))
        Return v Is Nothing OrElse v Is DBNull.Value
    End Function

    Private Function FieldDefault(index As Integer) As String Implements IFieldSource.FieldDefault
        Return Definition(FieldName(index), "Dflt")
    End Function

    Private Function FieldLinkedTable(index As Integer) As String Implements IFieldSource.FieldLinkedTable
        Return Definition(FieldName(index), "RTable")
    End Function

    ''' <summary>
    ''' A column of the field's definition in CUFD ("" when the table keeps none).
    ''' </summary>
    Private Function Definition(column As String, what As String) As String
        Dim v As Object = Owner.Comp.Scalar("SELECT " & CompanyClass.Q(what) & " FROM ""CUFD"" WHERE ""TableID"" = @p0 AND 'U_' || ""AliasID"" = @p1", Owner.Table, column)
        Return If(v Is Nothing, "", CStr(v))
    End Function

    Private Sub SetFieldValue(index As Integer, value As Object) Implements IFieldSource.SetFieldValue
        Owner.UserValues(FieldName(index)) = value
    End Sub
End Class

Public Interface IUserTables
    ReadOnly Property Count As Integer
    Function Item(ByVal Index As Object) As UserTable
End Interface

Public Interface UserTables
    Inherits IUserTables
End Interface

''' <summary>
''' The user tables of the company (OUTB), by position or by name.
''' </summary>
Public Class UserTablesClass
    Inherits ComObject
    Implements UserTables

    Private ReadOnly Comp As CompanyClass

    Friend Sub New(company As CompanyClass)
        Comp = company
    End Sub

    Private Function Names() As List(Of String)
        Return Comp.Run("SELECT ""TableName"" FROM ""OUTB"" ORDER BY ""TblNum""").Rows.Select(Function(r) CStr(r(0))).ToList()
    End Function

    Public ReadOnly Property Count As Integer Implements IUserTables.Count
        Get
            Return Names().Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As UserTable Implements IUserTables.Item
        Dim all As List(Of String) = Names()
        Dim name As String
        If TypeOf Index Is String Then
            name = all.FirstOrDefault(Function(n) String.Equals(n, CStr(Index).TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then Throw New COMException("Table utilisateur introuvable : " & CStr(Index), CompanyClass.ErrNotFound)
        Else
            name = all(CInt(Index))
        End If
        Return New UserTableClass(Comp, name)
    End Function
End Class

Public Interface IUserTable
    ReadOnly Property TableName As String
    Property Code As String
    Property Name As String
    ReadOnly Property UserFields As UserFields
    Function GetByKey(ByVal Code As String) As Boolean
    Function Add() As Integer
    Function Update() As Integer
End Interface

Public Interface UserTable
    Inherits IUserTable
End Interface

''' <summary>
''' A row of a user table "@NAME": Code, Name and its user fields.
''' </summary>
Public Class UserTableClass
    Inherits BusinessObject
    Implements UserTable

    Friend Sub New(company As CompanyClass, name As String)
        MyBase.New(company, BoObjectTypes.oUserTables, GetType(IUserTable), "@" & name.ToUpperInvariant(), "Code")
        _TableName = name.ToUpperInvariant()
    End Sub

    Public ReadOnly Property TableName As String Implements IUserTable.TableName
    Public Property Code As String Implements IUserTable.Code
    Public Property Name As String Implements IUserTable.Name

    Public ReadOnly Property UserFields As UserFields Implements IUserTable.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public Function GetByKey(ByVal Code As String) As Boolean Implements IUserTable.GetByKey
        Dim name As String = TableName
        If Not LoadByKey(Code) Then Return False
        _TableName = name
        Return True
    End Function

    Public Function Add() As Integer Implements IUserTable.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IUserTable.Update
        Return UpdateObject()
    End Function
End Class
