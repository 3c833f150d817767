' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the bridge object SBObob, the
' company service with the general service of user objects (GeneralService / GeneralData), and
' the internal messages (Messages) with their recipients and attachments.
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' Only mpt_Price is declared here, while the DI API's enumeration also has mpt_Sum, mpt_Rate,
''' mpt_Quantity, mpt_Percent and mpt_Measure.
''' </summary>
Public Enum BoMoneyPrecisionTypes
    mpt_Price = 1
End Enum

#Region "SBObob"
Public Interface ISBObob
    Function ConvertValidValueToEnumValue(ByVal EnumName As String, ByVal ValidValue As String) As Integer
    Function ConvertEnumValueToValidValue(ByVal EnumName As String, ByVal EnumValue As Integer) As String
    Function Format_MoneyToString(ByVal Money As Double, ByVal Precision As BoMoneyPrecisionTypes) As Recordset
    Function GetItemPrice(ByVal CardCode As String, ByVal ItemCode As String, ByVal Amount As Double, ByVal [Date] As Date) As Recordset
    Function GetSystemPermission(ByVal UserCode As String, ByVal PermissionID As String) As Recordset
End Interface

Public Interface SBObob
    Inherits ISBObob
End Interface

Public Class SBObobClass
    Inherits ComObject
    Implements SBObob

    Private ReadOnly Comp As CompanyClass

    Friend Sub New(company As CompanyClass)
        Comp = company
    End Sub

    Private Shared Function EnumType(name As String) As Type
        Dim t As Type = GetType(SBObobClass).Assembly.GetType("SAPbobsCOM." & name.Replace("SAPbobsCOM.", ""), False, True)
        If t Is Nothing OrElse Not t.IsEnum Then Throw New COMException("Énumération inconnue : " & name, CompanyClass.ErrGeneral)
        Return t
    End Function

    ''' <summary>
    ''' The value of an enumeration for the code the SAP tables keep ('Y' gives tYES...).
    ''' </summary>
    Public Function ConvertValidValueToEnumValue(ByVal EnumName As String, ByVal ValidValue As String) As Integer Implements ISBObob.ConvertValidValueToEnumValue
        Return Convert.ToInt32(DataObject.EnumOfCode(EnumType(EnumName), ValidValue))
    End Function

    Public Function ConvertEnumValueToValidValue(ByVal EnumName As String, ByVal EnumValue As Integer) As String Implements ISBObob.ConvertEnumValueToValidValue
        Return Convert.ToString(DataObject.EnumCode([Enum].ToObject(EnumType(EnumName), EnumValue)), CultureInfo.InvariantCulture)
    End Function

    Private Function Rows(r As QueryResult) As Recordset
        Dim rs As New RecordsetClass(Comp)
        rs.Load(r)
        Return rs
    End Function

    ''' <summary>
    ''' The amount written with the company's separators (OADM) and the decimals of its kind.
    ''' </summary>
    Public Function Format_MoneyToString(ByVal Money As Double, ByVal Precision As BoMoneyPrecisionTypes) As Recordset Implements ISBObob.Format_MoneyToString
        Dim col As String = {"SumDec", "PriceDec", "RateDec", "QtyDec", "PercentDec", "MeasureDec"}(CInt(Precision))
        Dim r As QueryResult = Comp.Run("SELECT ""DecSep"", ""ThousSep"", " & CompanyClass.Q(col) & " FROM ""OADM""")
        If r.Rows.Count = 0 Then Throw New COMException("Paramètres de la société (OADM) absents", CompanyClass.ErrNotFound)
        Dim nfi As New NumberFormatInfo With {
            .NumberDecimalSeparator = CStr(If(r.Rows(0)(0) Is DBNull.Value, ",", r.Rows(0)(0))),
            .NumberGroupSeparator = CStr(If(r.Rows(0)(1) Is DBNull.Value, "", r.Rows(0)(1))),
            .NumberDecimalDigits = CInt(If(r.Rows(0)(2) Is DBNull.Value, 2, r.Rows(0)(2)))}
        Dim result As New QueryResult
        result.Names.Add("Money")
        result.TypeNames.Add("character varying")
        result.Rows.Add({Money.ToString("N", nfi)})
        Return Rows(result)
    End Function

    ''' <summary>
    ''' The item's price in the price list of the business partner (the first list without one),
    ''' with its currency.
    ''' </summary>
    Public Function GetItemPrice(ByVal CardCode As String, ByVal ItemCode As String, ByVal Amount As Double, ByVal [Date] As Date) As Recordset Implements ISBObob.GetItemPrice
        ' Amount and Date play no part in this stub's query, and no special prices of the business
        ' partner apply, whereas the DI API's GetItemPrice takes the quantity, the date and such
        ' prices into account.
        Return Rows(Comp.Run("SELECT ""Price"", ""Currency"" FROM ""ITM1"" WHERE ""ItemCode"" = @p0 AND ""PriceList"" = " &
                             "COALESCE((SELECT ""ListNum"" FROM ""OCRD"" WHERE ""CardCode"" = @p1), (SELECT MIN(""ListNum"") FROM ""OPLN""))", ItemCode, If(CardCode, "")))
    End Function

    ''' <summary>
    ''' The permission a user has on an entry of the permission tree, as a BoPermission value: full
    ''' for a superuser, otherwise what USR3 gives him (none when nothing).
    ''' </summary>
    Public Function GetSystemPermission(ByVal UserCode As String, ByVal PermissionID As String) As Recordset Implements ISBObob.GetSystemPermission
        Dim superUser As Object = Comp.Scalar("SELECT ""SUPERUSER"" FROM ""OUSR"" WHERE ""USER_CODE"" = @p0", UserCode)
        Dim permission As BoPermission = BoPermission.boper_None
        If superUser IsNot Nothing AndAlso CStr(superUser) = "Y" Then
            permission = BoPermission.boper_Full
        Else
            Dim code As Object = Comp.Scalar("SELECT p.""Permission"" FROM ""USR3"" p JOIN ""OUSR"" u ON u.""USERID"" = p.""UserLink"" WHERE u.""USER_CODE"" = @p0 AND p.""PermId"" = @p1", UserCode, PermissionID)
            If code IsNot Nothing Then permission = CType(DataObject.EnumOfCode(GetType(BoPermission), code), BoPermission)
        End If
        Dim result As New QueryResult
        result.Names.Add("Permission")
        result.TypeNames.Add("integer")
        result.Rows.Add({CInt(permission)})
        Return Rows(result)
    End Function
End Class
#End Region

#Region "CompanyService and GeneralService"
Public Interface ICompanyService
    Function GetGeneralService(ByVal pServiceCode As String) As GeneralService
End Interface

Public Interface CompanyService
    Inherits ICompanyService
End Interface

Public Class CompanyServiceClass
    Inherits ComObject
    Implements CompanyService

    Private ReadOnly Comp As CompanyClass

    Friend Sub New(company As CompanyClass)
        Comp = company
    End Sub

    ''' <summary>
    ''' The service of a user object registered by UserObjectsMD (OUDO).
    ''' </summary>
    Public Function GetGeneralService(ByVal pServiceCode As String) As GeneralService Implements ICompanyService.GetGeneralService
        Dim udo As New UserObjectsMDClass(Comp)
        If Not udo.GetByKey(pServiceCode) Then Throw New COMException("Objet utilisateur introuvable : " & pServiceCode, CompanyClass.ErrNotFound)
        Return New GeneralServiceClass(Comp, udo)
    End Function
End Class

''' <summary>
''' The DI API's GeneralService also offers GetByParams, Update, Delete and Close; this stub only
''' builds data and adds it, so reading back, changing or removing a user object through the service
''' is not possible here.
''' </summary>
Public Interface IGeneralService
    Function GetDataInterface(ByVal DataInterface As GeneralServiceDataInterfaces) As Object
    ''' <summary>
    ''' Here Add returns nothing, while the DI API's GeneralService.Add returns a GeneralDataParams
    ''' holding the new key; in this stub the key is only recorded through the company's new object
    ''' key.
    ''' </summary>
    Sub Add(ByVal Data As GeneralData)
End Interface

Public Interface GeneralService
    Inherits IGeneralService
End Interface

Public Class GeneralServiceClass
    Inherits ComObject
    Implements GeneralService

    Private ReadOnly Comp As CompanyClass
    Private ReadOnly Udo As UserObjectsMDClass

    Friend Sub New(company As CompanyClass, udo As UserObjectsMDClass)
        Comp = company
        Me.Udo = udo
    End Sub

    Public Function GetDataInterface(ByVal DataInterface As GeneralServiceDataInterfaces) As Object Implements IGeneralService.GetDataInterface
        ' Only gsGeneralData is handled; asking for gsGeneralDataParams or another data interface
        ' throws in this stub, while the DI API supplies those objects.
        If DataInterface <> GeneralServiceDataInterfaces.gsGeneralData Then Throw New COMException("Interface de données non gérée : " & DataInterface.ToString, CompanyClass.ErrGeneral)
        Dim data As New GeneralDataClass(Comp, "@" & Udo.TableName)
        Dim ct As UserObjectMD_ChildTablesClass = CType(Udo.ChildTables, UserObjectMD_ChildTablesClass)
        For Each i As Integer In ct.EachLine()
            If Not String.IsNullOrEmpty(ct.TableName) Then data.Children(ct.TableName.TrimStart("@"c).ToUpperInvariant()) = New GeneralDataCollectionClass(Comp, "@" & ct.TableName.TrimStart("@"c).ToUpperInvariant())
        Next
        Return data
    End Function

    ''' <summary>
    ''' Writes the object's row in its main table and the rows of its children; throws, as the
    ''' service does, when that fails.
    ''' </summary>
    Public Sub Add(ByVal Data As GeneralData) Implements IGeneralService.Add
        Dim d As GeneralDataClass = CType(Data, GeneralDataClass)
        Try
            Comp.Locked(Function()
                            Dim row As Dictionary(Of String, Object) = d.Values
                            If Udo.ObjectType = BoUDOObjType.boud_Document AndAlso Not row.ContainsKey("DocEntry") Then
                                row("DocEntry") = CInt(Comp.Scalar("SELECT COALESCE(MAX(""DocEntry""), 0) + 1 FROM " & CompanyClass.Q(d.Table)))
                            End If
                            row("Object") = Udo.Code
                            Comp.InsertValues(d.Table, row)
                            Dim key As String = If(Udo.ObjectType = BoUDOObjType.boud_Document, "DocEntry", "Code")
                            For Each child As GeneralDataCollectionClass In d.Children.Values
                                Dim n As Integer = 0
                                For Each line As GeneralDataClass In child.Items
                                    n += 1
                                    Dim lineRow As Dictionary(Of String, Object) = line.Values
                                    lineRow(key) = row(key)
                                    lineRow("LineId") = n
                                    lineRow("Object") = Udo.Code
                                    Comp.InsertValues(child.Table, lineRow)
                                Next
                            Next
                            Comp.SetNewObjectKey(Convert.ToString(row(key), CultureInfo.InvariantCulture))
                            Return True
                        End Function)
            Comp.SetError(0, "")
        Catch ex As Exception
            Comp.SetError(CompanyClass.ErrStatement, ex.Message)
            Throw New COMException(ex.Message, CompanyClass.ErrStatement)
        End Try
    End Sub
End Class

''' <summary>
''' The DI API's GeneralData also has GetProperty, so values set here cannot be read back through
''' this interface.
''' </summary>
Public Interface IGeneralData
    Sub SetProperty(ByVal Name As String, ByVal Value As Object)
    Function Child(ByVal Name As String) As GeneralDataCollection
End Interface

Public Interface GeneralData
    Inherits IGeneralData
End Interface

''' <summary>
''' The values of one row of a user object (by column name), with the rows of its children.
''' </summary>
Public Class GeneralDataClass
    Inherits ComObject
    Implements GeneralData

    Private ReadOnly Comp As CompanyClass
    Friend ReadOnly Table As String
    Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Children As New Dictionary(Of String, GeneralDataCollectionClass)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(company As CompanyClass, table As String)
        Comp = company
        Me.Table = table
    End Sub

    Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IGeneralData.SetProperty
        If Not Comp.TableColumns(Table).Contains(Name, StringComparer.OrdinalIgnoreCase) Then Throw New COMException("Propriété inconnue : " & Name, CompanyClass.ErrGeneral)
        Values(Name) = Value
    End Sub

    Public Function Child(ByVal Name As String) As GeneralDataCollection Implements IGeneralData.Child
        Dim c As GeneralDataCollectionClass = Nothing
        If Not Children.TryGetValue(Name.TrimStart("@"c), c) Then Throw New COMException("Table enfant inconnue : " & Name, CompanyClass.ErrGeneral)
        Return c
    End Function
End Class

''' <summary>
''' The DI API's GeneralDataCollection also has Item, Count and Remove; this stub can only append
''' lines.
''' </summary>
Public Interface IGeneralDataCollection
    Function Add() As GeneralData
End Interface

Public Interface GeneralDataCollection
    Inherits IGeneralDataCollection
End Interface

Public Class GeneralDataCollectionClass
    Inherits ComObject
    Implements GeneralDataCollection

    Private ReadOnly Comp As CompanyClass
    Friend ReadOnly Table As String
    Friend ReadOnly Items As New List(Of GeneralDataClass)

    Friend Sub New(company As CompanyClass, table As String)
        Comp = company
        Me.Table = table
    End Sub

    Public Function Add() As GeneralData Implements IGeneralDataCollection.Add
        Dim line As New GeneralDataClass(Comp, Table)
        Items.Add(line)
        Return line
    End Function
End Class
#End Region

#Region "Messages"
Public Interface IMessages
    Property Subject As String
    <Column("MsgText")> Property MessageText As String
    ReadOnly Property Recipients As Recipients
    ReadOnly Property Attachments As Attachments
    Function Add() As Integer
End Interface

Public Interface Messages
    Inherits IMessages
End Interface

Public Interface IRecipients
    Property UserCode As String
    Property SendInternal As BoYesNoEnum
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
End Interface

Public Interface Recipients
    Inherits IRecipients
End Interface

Public Interface IAttachments
    Function Add() As Attachment
    Function Item(ByVal Index As Object) As Attachment
End Interface

Public Interface Attachments
    Inherits IAttachments
End Interface

Public Interface IAttachment
    Property FileName As String
End Interface

Public Interface Attachment
    Inherits IAttachment
End Interface

''' <summary>
''' An internal message of SAP B1: a row of OMSG, one inbox row (OAIB) per recipient user, its
''' files recorded in the attachments table (ATC1).
''' </summary>
Public Class MessagesClass
    Inherits BusinessObject
    Implements Messages

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oMessages, GetType(IMessages), "OMSG", "Code")
        AutoKey = True
        _Recipients = New RecipientsClass(company)
        _Attachments = New AttachmentsClass()
    End Sub

    Private Code As Integer
    Public Property Subject As String Implements IMessages.Subject
    Public Property MessageText As String Implements IMessages.MessageText
    Public ReadOnly Property Recipients As Recipients Implements IMessages.Recipients
    Public ReadOnly Property Attachments As Attachments Implements IMessages.Attachments

    ''' <summary>
    ''' Every recipient must be a user of the company, and every attached file must exist.
    ''' </summary>
    Friend Overrides Function Check() As String
        Dim rc As RecipientsClass = CType(Recipients, RecipientsClass)
        Dim any As Boolean = False
        For Each i As Integer In rc.EachLine()
            If String.IsNullOrEmpty(rc.UserCode) Then Continue For
            any = True
            If Comp.Scalar("SELECT 1 FROM ""OUSR"" WHERE ""USER_CODE"" = @p0", rc.UserCode) Is Nothing Then Return "Utilisateur destinataire introuvable : " & rc.UserCode
        Next
        If Not any Then Return "Aucun destinataire pour le message"
        For Each a As AttachmentClass In CType(Attachments, AttachmentsClass).Items
            If Not String.IsNullOrEmpty(a.FileName) AndAlso Not IO.File.Exists(a.FileName) Then Return "Pièce jointe introuvable : " & a.FileName
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Numbers the message and records its attachments; the recipients' inbox rows are written with
    ''' it.
    ''' </summary>
    Friend Overrides Sub BeforeAdd()
        Code = CInt(Comp.Scalar("SELECT COALESCE(MAX(""Code""), 0) + 1 FROM ""OMSG"""))
        Dim files As List(Of String) = CType(Attachments, AttachmentsClass).Items.Select(Function(a) a.FileName).Where(Function(f) Not String.IsNullOrEmpty(f)).ToList()
        If files.Count = 0 Then Return
        Dim entry As Integer = CInt(Comp.Scalar("SELECT COALESCE(MAX(""AbsEntry""), 0) + 1 FROM ""ATC1"""))
        For i As Integer = 0 To files.Count - 1
            Dim dir As String = IO.Path.GetDirectoryName(files(i))
            Comp.Run("INSERT INTO ""ATC1"" (""AbsEntry"", ""Line"", ""srcPath"", ""trgtPath"", ""FileName"", ""FileExt"", ""Date"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                     entry, i + 1, dir, dir, IO.Path.GetFileNameWithoutExtension(files(i)), IO.Path.GetExtension(files(i)).TrimStart("."c), Now)
        Next
        AttachmentEntry = entry
    End Sub

    Private AttachmentEntry As Integer

    Friend Overrides Function RowValues() As Dictionary(Of String, Object)
        Dim row As Dictionary(Of String, Object) = MyBase.RowValues()
        row("Code") = Code
        Return row
    End Function

    Friend Overrides Sub SaveLines(key As Object())
        If AttachmentEntry > 0 Then Comp.Run("UPDATE ""OMSG"" SET ""AtcEntry"" = @p0 WHERE ""Code"" = @p1", AttachmentEntry, key(0))
        Dim rc As RecipientsClass = CType(Recipients, RecipientsClass)
        For Each i As Integer In rc.EachLine()
            If String.IsNullOrEmpty(rc.UserCode) OrElse rc.SendInternal <> BoYesNoEnum.tYES Then Continue For
            Comp.Run("INSERT INTO ""OAIB"" (""AlertCode"", ""UserSign"", ""Opened"", ""RecDate"", ""WasRead"") SELECT @p0, ""USERID"", 'N', @p1, 'N' FROM ""OUSR"" WHERE ""USER_CODE"" = @p2",
                     key(0), Now, rc.UserCode)
        Next
    End Sub

    Public Function Add() As Integer Implements IMessages.Add
        Return AddObject()
    End Function
End Class

Public Class RecipientsClass
    Inherits DataLines
    Implements Recipients

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IRecipients), Nothing)
        TakeBlank()
    End Sub

    Public Property UserCode As String Implements IRecipients.UserCode
    Public Property SendInternal As BoYesNoEnum = BoYesNoEnum.tNO Implements IRecipients.SendInternal

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IRecipients.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IRecipients.Add
        AddLine()
    End Sub
End Class

Public Class AttachmentsClass
    Inherits ComObject
    Implements Attachments

    Friend ReadOnly Items As New List(Of AttachmentClass)

    Public Function Add() As Attachment Implements IAttachments.Add
        Dim a As New AttachmentClass
        Items.Add(a)
        Return a
    End Function

    Public Function Item(ByVal Index As Object) As Attachment Implements IAttachments.Item
        Return Items(CInt(Index))
    End Function
End Class

Public Class AttachmentClass
    Inherits ComObject
    Implements Attachment

    Public Property FileName As String Implements IAttachment.FileName
End Class
#End Region
