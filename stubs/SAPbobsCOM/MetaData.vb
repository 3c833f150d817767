' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the metadata objects. They change
' the company database as SAP B1 does: UserTablesMD makes the "@NAME" tables, UserFieldsMD the
' U_x columns (with their valid values), UserKeysMD the indexes, UserObjectsMD registers user
' objects; each keeps its rows of the SAP catalogue (OUTB, CUFD / UFD1, OUKD / UKD1,
' OUDO / UDO1), which the code then queries.
Imports System.Reflection
Imports System.Runtime.InteropServices

#Region "UserTablesMD"
''' <summary>
''' The SAP UserTablesMD interface has more members than these, for example GetAsXML and SaveXML;
''' only the members declared here exist in this stub.
''' </summary>
Public Interface IUserTablesMD
    Property TableName As String
    <Column("Descr")> Property TableDescription As String
    <Column("ObjectType")> Property TableType As BoUTBTableType
    Property Archivable As BoYesNoEnum
    Function GetByKey(ByVal TableName As String) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function Remove() As Integer
End Interface

Public Interface UserTablesMD
    Inherits IUserTablesMD
End Interface

Public Class UserTablesMDClass
    Inherits BusinessObject
    Implements UserTablesMD

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserTables, GetType(IUserTablesMD), "OUTB", "TableName")
    End Sub

    Public Property TableName As String Implements IUserTablesMD.TableName
    Public Property TableDescription As String Implements IUserTablesMD.TableDescription
    Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject Implements IUserTablesMD.TableType
    Public Property Archivable As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserTablesMD.Archivable

    Public Function GetByKey(ByVal TableName As String) As Boolean Implements IUserTablesMD.GetByKey
        Return LoadByKey(TableName.TrimStart("@"c).ToUpperInvariant())
    End Function

    ''' <summary>
    ''' The columns a user table of each type starts with (Code and Name for a plain table).
    ''' </summary>
    Private Function StartColumns() As String
        Select Case TableType
            Case BoUTBTableType.bott_MasterData
                Return """Code"" varchar(50) PRIMARY KEY, ""Name"" varchar(100), ""DocEntry"" integer, ""Canceled"" char(1) DEFAULT 'N', ""Object"" varchar(20), ""LogInst"" integer, ""UserSign"" integer, ""Transfered"" char(1) DEFAULT 'N', ""CreateDate"" timestamp, ""CreateTime"" smallint, ""UpdateDate"" timestamp, ""UpdateTime"" smallint, ""DataSource"" char(1)"
            Case BoUTBTableType.bott_MasterDataLines
                Return """Code"" varchar(50), ""LineId"" integer, ""Object"" varchar(20), ""LogInst"" integer, PRIMARY KEY (""Code"", ""LineId"")"
            Case BoUTBTableType.bott_Document
                Return """DocEntry"" integer PRIMARY KEY, ""DocNum"" integer, ""Period"" integer, ""Instance"" smallint, ""Series"" integer, ""Handwrtten"" char(1) DEFAULT 'N', ""Canceled"" char(1) DEFAULT 'N', ""Object"" varchar(20), ""LogInst"" integer, ""UserSign"" integer, ""Transfered"" char(1) DEFAULT 'N', ""Status"" char(1) DEFAULT 'O', ""CreateDate"" timestamp, ""CreateTime"" smallint, ""UpdateDate"" timestamp, ""UpdateTime"" smallint, ""DataSource"" char(1), ""Remark"" text"
            Case BoUTBTableType.bott_DocumentLines
                Return """DocEntry"" integer, ""LineId"" integer, ""VisOrder"" integer, ""Object"" varchar(20), ""LogInst"" integer, PRIMARY KEY (""DocEntry"", ""LineId"")"
            Case Else
                Return """Code"" varchar(50) PRIMARY KEY, ""Name"" varchar(100)"
        End Select
    End Function

    Public Function Add() As Integer Implements IUserTablesMD.Add
        Try
            Dim name As String = If(TableName, "").Trim().TrimStart("@"c).ToUpperInvariant()
            If name = "" OrElse name.Length > 19 Then Return Comp.SetError(CompanyClass.ErrGeneral, "Nom de table utilisateur invalide : '" & TableName & "'")
            Comp.Locked(Function()
                            If Comp.Scalar("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", name) IsNot Nothing Then
                                Throw New DuplicateNameException("La table utilisateur " & name & " existe déjà")
                            End If
                            Comp.Run("CREATE TABLE " & CompanyClass.Q("@" & name) & " (" & StartColumns() & ")")
                            Dim tblNum As Integer = CInt(Comp.Scalar("SELECT COALESCE(MAX(""TblNum""), 0) + 1 FROM ""OUTB"""))
                            Comp.Run("INSERT INTO ""OUTB"" (""TableName"", ""Descr"", ""TblNum"", ""ObjectType"", ""Archivable"") VALUES (@p0, @p1, @p2, @p3, @p4)",
                                     name, If(TableDescription, ""), tblNum, CInt(TableType).ToString, CStr(EnumCode(Archivable)))
                            Return True
                        End Function)
            Comp.ForgetColumns()
            TableName = name
            LoadedKey = {name}
            Comp.SetNewObjectKey(name)
            Return Comp.SetError(0, "")
        Catch ex As DuplicateNameException
            Return Comp.SetError(-2035, ex.Message)
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only the description of a table changes.
    ''' </summary>
    Public Function Update() As Integer Implements IUserTablesMD.Update
        Try
            If LoadedKey Is Nothing AndAlso Not GetByKeyKeepingValues() Then Return Comp.GetLastErrorCode()
            Comp.Run("UPDATE ""OUTB"" SET ""Descr"" = @p0, ""Archivable"" = @p1 WHERE ""TableName"" = @p2", If(TableDescription, ""), CStr(EnumCode(Archivable)), LoadedKey(0))
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    Private Function GetByKeyKeepingValues() As Boolean
        Dim s As Dictionary(Of String, Object) = Snapshot()
        If Not GetByKey(TableName) Then Return False
        Restore(s)
        Return True
    End Function

    ''' <summary>
    ''' Drops the table with its fields, valid values and keys.
    ''' </summary>
    Public Function Remove() As Integer Implements IUserTablesMD.Remove
        Try
            Dim name As String = CStr(If(LoadedKey, {TableName.TrimStart("@"c).ToUpperInvariant()})(0))
            Comp.Locked(Function()
                            Comp.Run("DROP TABLE IF EXISTS " & CompanyClass.Q("@" & name))
                            Comp.Run("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p0", "@" & name)
                            Comp.Run("DELETE FROM ""CUFD"" WHERE ""TableID"" = @p0", "@" & name)
                            Comp.Run("DELETE FROM ""UKD1"" WHERE ""TableName"" IN (@p0, @p1)", name, "@" & name)
                            Comp.Run("DELETE FROM ""OUKD"" WHERE ""TableName"" IN (@p0, @p1)", name, "@" & name)
                            Comp.Run("DELETE FROM ""OUTB"" WHERE ""TableName"" = @p0", name)
                            Return True
                        End Function)
            Comp.ForgetColumns()
            LoadedKey = Nothing
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function
End Class
#End Region

#Region "UserFieldsMD"
Public Interface IUserFieldsMD
    <Column("TableID")> Property TableName As String
    <Column("AliasID")> Property Name As String
    <Column("Descr")> Property Description As String
    <Column("TypeID")> Property Type As BoFieldTypes
    <Column("EditType")> Property SubType As BoFldSubTypes
    <Column("SizeID")> Property Size As Integer
    Property EditSize As Integer
    <Column("Dflt")> Property DefaultValue As String
    <Column("NotNull")> Property Mandatory As BoYesNoEnum
    <Column("RTable")> Property LinkedTable As String
    <Column("RelUDO")> Property LinkedUDO As String
    ReadOnly Property FieldID As Integer
    ReadOnly Property ValidValues As ValidValuesMD
    Function GetByKey(ByVal TableName As String, ByVal FieldID As Integer) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function Remove() As Integer
End Interface

Public Interface UserFieldsMD
    Inherits IUserFieldsMD
End Interface

Public Interface IValidValuesMD
    <Column("FldValue")> Property Value As String
    <Column("Descr")> Property Description As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
End Interface

Public Interface ValidValuesMD
    Inherits IValidValuesMD
End Interface

Public Class ValidValuesMDClass
    Inherits DataLines
    Implements ValidValuesMD

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IValidValuesMD), Nothing)
        TakeBlank()
    End Sub

    Public Property Value As String Implements IValidValuesMD.Value
    Public Property Description As String Implements IValidValuesMD.Description

    Public ReadOnly Property Count As Integer Implements IValidValuesMD.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IValidValuesMD.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IValidValuesMD.Add
        AddLine()
    End Sub
End Class

Public Class UserFieldsMDClass
    Inherits BusinessObject
    Implements UserFieldsMD

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserFields, GetType(IUserFieldsMD), "CUFD", "TableID", "FieldID")
    End Sub

    Public Property TableName As String Implements IUserFieldsMD.TableName
    Public Property Name As String Implements IUserFieldsMD.Name
    Public Property Description As String Implements IUserFieldsMD.Description
    Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha Implements IUserFieldsMD.Type
    Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None Implements IUserFieldsMD.SubType
    Public Property Size As Integer Implements IUserFieldsMD.Size
    Public Property EditSize As Integer Implements IUserFieldsMD.EditSize
    Public Property DefaultValue As String Implements IUserFieldsMD.DefaultValue
    Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserFieldsMD.Mandatory
    Public Property LinkedTable As String Implements IUserFieldsMD.LinkedTable
    Public Property LinkedUDO As String Implements IUserFieldsMD.LinkedUDO
    Public ReadOnly Property FieldID As Integer = -1 Implements IUserFieldsMD.FieldID
    Public ReadOnly Property ValidValues As ValidValuesMD = New ValidValuesMDClass(Comp) Implements IUserFieldsMD.ValidValues

    ''' <summary>
    ''' The table a field is added to as CUFD names it: a user table with its "@" (it may be named
    ''' without), a SAP table as it is.
    ''' </summary>
    Friend Shared Function TableId(comp As CompanyClass, name As String) As String
        Dim t As String = If(name, "").Trim().ToUpperInvariant()
        If t.StartsWith("@") Then Return t
        If comp.Scalar("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", t) IsNot Nothing Then Return "@" & t
        Return t
    End Function

    ''' <summary>
    ''' The tables that get the column: a field of a marketing document goes to every document
    ''' table of the same kind (all headers, or all lines), as in SAP B1.
    ''' </summary>
    Private Shared Function PhysicalTables(tableId As String) As List(Of String)
        For Each p As String In Catalogue.DocumentPrefixes
            If tableId = "O" & p Then Return Catalogue.DocumentPrefixes.Select(Function(x) "O" & x).ToList()
            If tableId = p & "1" Then Return Catalogue.DocumentPrefixes.Select(Function(x) x & "1").ToList()
        Next
        Return New List(Of String) From {tableId}
    End Function

    Private Function ColumnType() As String
        Select Case Type
            Case BoFieldTypes.db_Memo : Return "text"
            Case BoFieldTypes.db_Numeric : Return "integer"
            Case BoFieldTypes.db_Float : Return "numeric(19,6)"
            Case BoFieldTypes.db_Date : Return If(SubType = BoFldSubTypes.st_Time, "smallint", "timestamp")
            Case Else : Return "varchar(" & AlphaSize().ToString & ")"
        End Select
    End Function

    Private Function AlphaSize() As Integer
        Dim n As Integer = Math.Max(Size, EditSize)
        Return If(n > 0, n, 10)
    End Function

    Private Function DefaultClause() As String
        If String.IsNullOrEmpty(DefaultValue) Then Return ""
        Select Case Type
            Case BoFieldTypes.db_Numeric, BoFieldTypes.db_Float
                Return " DEFAULT " & Double.Parse(DefaultValue, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"
        End Select
    End Function

    Public Function GetByKey(ByVal TableName As String, ByVal FieldID As Integer) As Boolean Implements IUserFieldsMD.GetByKey
        Return LoadByKey(TableId(Comp, TableName), FieldID)
    End Function

    Friend Overrides Sub AfterLoad()
        Dim r As QueryResult = Comp.Run("SELECT * FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1 ORDER BY ""IndexID""", LoadedKey)
        CType(ValidValues, ValidValuesMDClass).LoadRows(Enumerable.Range(0, r.Rows.Count).Select(Function(i) RowOf(r, i)).ToList())
    End Sub

    Private Sub SaveValidValues(key As Object())
        Comp.Run("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", key)
        Dim index As Integer = 0
        Dim vv As ValidValuesMDClass = CType(ValidValues, ValidValuesMDClass)
        For Each i As Integer In vv.EachLine()
            If String.IsNullOrEmpty(vv.Value) Then Continue For
            Comp.Run("INSERT INTO ""UFD1"" (""TableID"", ""FieldID"", ""IndexID"", ""FldValue"", ""Descr"") VALUES (@p0, @p1, @p2, @p3, @p4)", key(0), key(1), index, vv.Value, If(vv.Description, ""))
            index += 1
        Next
    End Sub

    Public Function Add() As Integer Implements IUserFieldsMD.Add
        Try
            If String.IsNullOrEmpty(Name) OrElse String.IsNullOrEmpty(TableName) Then Return Comp.SetError(CompanyClass.ErrGeneral, "Nom de champ ou de table non renseigné")
            If Mandatory = BoYesNoEnum.tYES AndAlso String.IsNullOrEmpty(DefaultValue) Then Return Comp.SetError(CompanyClass.ErrGeneral, "Nom d'objet incorrect ; impossible d'ajouter le champ (valeur par défaut obligatoire)")
            Dim tid As String = TableId(Comp, TableName)
            Dim fieldAlias As String = If(Name.StartsWith("U_", StringComparison.OrdinalIgnoreCase), Name.Substring(2), Name)
            Dim newId As Integer = -1
            Comp.Locked(Function()
                            If Comp.Scalar("SELECT 1 FROM ""CUFD"" WHERE ""TableID"" = @p0 AND UPPER(""AliasID"") = UPPER(@p1)", tid, fieldAlias) IsNot Nothing Then
                                Throw New DuplicateNameException("Le champ U_" & fieldAlias & " existe déjà dans la table " & tid)
                            End If
                            For Each t As String In PhysicalTables(tid)
                                Comp.Run("ALTER TABLE " & CompanyClass.Q(t) & " ADD COLUMN " & CompanyClass.Q("U_" & fieldAlias) & " " & ColumnType() & DefaultClause() &
                                         If(Mandatory = BoYesNoEnum.tYES, " NOT NULL", ""))
                                Catalogue.CreateView(Comp, t)
                            Next
                            newId = CInt(Comp.Scalar("SELECT COALESCE(MAX(""FieldID""), -1) + 1 FROM ""CUFD"" WHERE ""TableID"" = @p0", tid))
                            Name = fieldAlias
                            TableName = tid
                            ' An alpha field's size is kept in both SizeID and EditSize, as SAP B1 does.
                            If Type = BoFieldTypes.db_Alpha Then EditSize = AlphaSize() : Size = EditSize
                            SetLoaded(GetType(IUserFieldsMD).GetProperty("FieldID"), newId)
                            Insert("CUFD", RowValues())
                            SaveValidValues({tid, newId})
                            Return True
                        End Function)
            Comp.ForgetColumns()
            LoadedKey = {tid, newId}
            Comp.SetNewObjectKey(tid & vbTab & newId.ToString)
            Return Comp.SetError(0, "")
        Catch ex As DuplicateNameException
            Return Comp.SetError(-2035, ex.Message)
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the description, size, default value, links and valid values of a field read by
    ''' GetByKey; a larger EditSize widens the column.
    ''' </summary>
    Public Function Update() As Integer Implements IUserFieldsMD.Update
        Try
            If LoadedKey Is Nothing Then Return Comp.SetError(CompanyClass.ErrNotFound, "Aucun enregistrement correspondant trouvé (ODBC -2028)")
            Comp.Locked(Function()
                            If Type = BoFieldTypes.db_Alpha Then
                                For Each t As String In PhysicalTables(CStr(LoadedKey(0)))
                                    Catalogue.DropView(Comp, t)
                                    Comp.Run("ALTER TABLE " & CompanyClass.Q(t) & " ALTER COLUMN " & CompanyClass.Q("U_" & Name) & " TYPE " & ColumnType())
                                    Catalogue.CreateView(Comp, t)
                                Next
                                EditSize = AlphaSize() : Size = EditSize
                            End If
                            UpdateRow("CUFD", RowValues(), LoadedKey)
                            SaveValidValues(LoadedKey)
                            Return True
                        End Function)
            Comp.ForgetColumns()
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    Public Function Remove() As Integer Implements IUserFieldsMD.Remove
        Try
            If LoadedKey Is Nothing Then Return Comp.SetError(CompanyClass.ErrNotFound, "Aucun enregistrement correspondant trouvé (ODBC -2028)")
            Comp.Locked(Function()
                            For Each t As String In PhysicalTables(CStr(LoadedKey(0)))
                                Catalogue.DropView(Comp, t)
                                Comp.Run("ALTER TABLE " & CompanyClass.Q(t) & " DROP COLUMN IF EXISTS " & CompanyClass.Q("U_" & Name))
                                Catalogue.CreateView(Comp, t)
                            Next
                            Comp.Run("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", LoadedKey)
                            Comp.Run("DELETE FROM ""CUFD"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", LoadedKey)
                            Return True
                        End Function)
            Comp.ForgetColumns()
            LoadedKey = Nothing
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function
End Class
#End Region

#Region "UserKeysMD"
''' <summary>
''' The SAP UserKeysMD also offers GetByKey, Update and Remove. In this stub a key can only be
''' added, so a key cannot be read back or dropped through this object.
''' </summary>
Public Interface IUserKeysMD
    Property TableName As String
    Property KeyName As String
    <Column("UniqueKey")> Property Unique As BoYesNoEnum
    <Column("KeyId")> ReadOnly Property KeyIndex As Integer
    ReadOnly Property Elements As UserKeysMD_Elements
    Function Add() As Integer
End Interface

Public Interface UserKeysMD
    Inherits IUserKeysMD
End Interface

Public Interface IUserKeysMD_Elements
    <Column("ColAlias")> Property ColumnAlias As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
End Interface

Public Interface UserKeysMD_Elements
    Inherits IUserKeysMD_Elements
End Interface

Public Class UserKeysMD_ElementsClass
    Inherits DataLines
    Implements UserKeysMD_Elements

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IUserKeysMD_Elements), Nothing)
        TakeBlank()
    End Sub

    Public Property ColumnAlias As String Implements IUserKeysMD_Elements.ColumnAlias

    Public ReadOnly Property Count As Integer Implements IUserKeysMD_Elements.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IUserKeysMD_Elements.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IUserKeysMD_Elements.Add
        AddLine()
    End Sub
End Class

Public Class UserKeysMDClass
    Inherits BusinessObject
    Implements UserKeysMD

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserKeys, GetType(IUserKeysMD), "OUKD", "TableName", "KeyId")
    End Sub

    Public Property TableName As String Implements IUserKeysMD.TableName
    Public Property KeyName As String Implements IUserKeysMD.KeyName
    Public Property Unique As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserKeysMD.Unique
    Public ReadOnly Property KeyIndex As Integer = -1 Implements IUserKeysMD.KeyIndex
    Public ReadOnly Property Elements As UserKeysMD_Elements = New UserKeysMD_ElementsClass(Comp) Implements IUserKeysMD.Elements

    ''' <summary>
    ''' The index's name in the database: table and key name.
    ''' </summary>
    Private Function IndexName(key As Object()) As String
        Return CStr(key(0)).TrimStart("@"c) & "_" & KeyName
    End Function

    Public Function Add() As Integer Implements IUserKeysMD.Add
        Try
            If String.IsNullOrEmpty(TableName) OrElse String.IsNullOrEmpty(KeyName) Then Return Comp.SetError(CompanyClass.ErrGeneral, "Nom de table ou de clé non renseigné")
            Dim name As String = TableName.ToUpperInvariant()
            Dim table As String = UserFieldsMDClass.TableId(Comp, name)
            Dim newId As Integer = -1
            Comp.Locked(Function()
                            If Comp.Scalar("SELECT 1 FROM ""OUKD"" WHERE ""TableName"" = @p0 AND ""KeyName"" = @p1", name, KeyName) IsNot Nothing Then
                                Throw New DuplicateNameException("La clé " & KeyName & " existe déjà pour la table " & name)
                            End If
                            newId = CInt(Comp.Scalar("SELECT COALESCE(MAX(""KeyId""), -1) + 1 FROM ""OUKD"" WHERE ""TableName"" = @p0", name))
                            Dim existing As List(Of String) = Comp.TableColumns(table)
                            Dim cols As New List(Of String)
                            Dim el As UserKeysMD_ElementsClass = CType(Elements, UserKeysMD_ElementsClass)
                            For Each i As Integer In el.EachLine()
                                If String.IsNullOrEmpty(el.ColumnAlias) Then Continue For
                                Dim c As String = existing.FirstOrDefault(Function(x) String.Equals(x, el.ColumnAlias, StringComparison.OrdinalIgnoreCase))
                                If c Is Nothing Then c = existing.FirstOrDefault(Function(x) String.Equals(x, "U_" & el.ColumnAlias, StringComparison.OrdinalIgnoreCase))
                                If c Is Nothing Then Throw New ArgumentException("Colonne " & el.ColumnAlias & " introuvable dans la table " & table)
                                Comp.Run("INSERT INTO ""UKD1"" (""TableName"", ""KeyId"", ""SubKeyId"", ""ColAlias"") VALUES (@p0, @p1, @p2, @p3)", name, newId, cols.Count, el.ColumnAlias)
                                cols.Add(c)
                            Next
                            If cols.Count = 0 Then Throw New ArgumentException("Aucune colonne pour la clé " & KeyName)
                            Comp.Run("CREATE " & If(Unique = BoYesNoEnum.tYES, "UNIQUE ", "") & "INDEX " & CompanyClass.Q(IndexName({name})) & " ON " & CompanyClass.Q(table) &
                                     " (" & String.Join(", ", cols.Select(Function(c) CompanyClass.Q(c))) & ")")
                            TableName = name
                            SetLoaded(GetType(IUserKeysMD).GetProperty("KeyIndex"), newId)
                            Insert("OUKD", RowValues())
                            Return True
                        End Function)
            LoadedKey = {name, newId}
            Comp.SetNewObjectKey(name & vbTab & newId.ToString)
            Return Comp.SetError(0, "")
        Catch ex As DuplicateNameException
            Return Comp.SetError(-2035, ex.Message)
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function
End Class
#End Region

#Region "UserObjectsMD"
''' <summary>
''' The SAP UserObjectsMD also offers Update and Remove, and many more settings such as form and
''' find columns. In this stub an object can only be read by its code or added.
''' </summary>
Public Interface IUserObjectsMD
    Property Code As String
    Property Name As String
    Property TableName As String
    <Column("TYPE")> Property ObjectType As BoUDOObjType
    <Column("CanDelete")> Property CanDelete As BoYesNoEnum
    <Column("CanClose")> Property CanClose As BoYesNoEnum
    <Column("CanCancel")> Property CanCancel As BoYesNoEnum
    <Column("CanFind")> Property CanFind As BoYesNoEnum
    <Column("CanLog")> Property CanLog As BoYesNoEnum
    <Column("MngSeries")> Property ManageSeries As BoYesNoEnum
    <Column("CanDefForm")> Property CanCreateDefaultForm As BoYesNoEnum
    ReadOnly Property ChildTables As UserObjectMD_ChildTables
    Function GetByKey(ByVal Code As String) As Boolean
    Function Add() As Integer
End Interface

Public Interface UserObjectsMD
    Inherits IUserObjectsMD
End Interface

''' <summary>
''' The SAP ChildTables collection also has Add, SetCurrentLine and Count to move between its lines.
''' This interface exposes only the two columns, so callers cannot add child-table lines through it,
''' unlike in SAP.
''' </summary>
Public Interface IUserObjectMD_ChildTables
    Property TableName As String
    <Column("SonName")> Property ObjectName As String
End Interface

Public Interface UserObjectMD_ChildTables
    Inherits IUserObjectMD_ChildTables
End Interface

Public Class UserObjectMD_ChildTablesClass
    Inherits DataLines
    Implements UserObjectMD_ChildTables

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IUserObjectMD_ChildTables), "UDO1", "Code", "SonNum")
        TakeBlank()
    End Sub

    Public Property TableName As String Implements IUserObjectMD_ChildTables.TableName
    Public Property ObjectName As String Implements IUserObjectMD_ChildTables.ObjectName
End Class

''' <summary>
''' A user object: its main user table and its child tables, which GeneralService then writes.
''' </summary>
Public Class UserObjectsMDClass
    Inherits BusinessObject
    Implements UserObjectsMD

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserObjectsMD, GetType(IUserObjectsMD), "OUDO", "Code")
    End Sub

    Public Property Code As String Implements IUserObjectsMD.Code
    Public Property Name As String Implements IUserObjectsMD.Name
    Public Property TableName As String Implements IUserObjectsMD.TableName
    Public Property ObjectType As BoUDOObjType = BoUDOObjType.boud_MasterData Implements IUserObjectsMD.ObjectType
    Public Property CanDelete As BoYesNoEnum = BoYesNoEnum.tYES Implements IUserObjectsMD.CanDelete
    Public Property CanClose As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.CanClose
    Public Property CanCancel As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.CanCancel
    Public Property CanFind As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.CanFind
    Public Property CanLog As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.CanLog
    Public Property ManageSeries As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.ManageSeries
    Public Property CanCreateDefaultForm As BoYesNoEnum = BoYesNoEnum.tNO Implements IUserObjectsMD.CanCreateDefaultForm
    Public ReadOnly Property ChildTables As UserObjectMD_ChildTables = New UserObjectMD_ChildTablesClass(Comp) Implements IUserObjectsMD.ChildTables

    Public Function GetByKey(ByVal Code As String) As Boolean Implements IUserObjectsMD.GetByKey
        Return LoadByKey(Code)
    End Function

    ''' <summary>
    ''' The main and child tables must be user tables already.
    ''' </summary>
    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(Code) Then Return "Code de l'objet utilisateur non renseigné"
        Dim tables As New List(Of String) From {TableName}
        Dim ct As UserObjectMD_ChildTablesClass = CType(ChildTables, UserObjectMD_ChildTablesClass)
        For Each i As Integer In ct.EachLine()
            If Not String.IsNullOrEmpty(ct.TableName) Then tables.Add(ct.TableName)
        Next
        For Each t As String In tables
            If Comp.Scalar("SELECT 1 FROM ""OUTB"" WHERE ""TableName"" = @p0", If(t, "").TrimStart("@"c).ToUpperInvariant()) Is Nothing Then
                Return "Table utilisateur " & t & " introuvable pour l'objet " & Code
            End If
        Next
        Return Nothing
    End Function

    Public Function Add() As Integer Implements IUserObjectsMD.Add
        If TableName IsNot Nothing Then TableName = TableName.TrimStart("@"c).ToUpperInvariant()
        Return AddObject()
    End Function
End Class
#End Region
