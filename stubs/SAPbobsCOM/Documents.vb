' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the marketing documents
' (Documents) with their lines, expenses, tax and address extensions and batch numbers. A
' document of type n lives in the tables of its family: O<p> (header), <p>1 (lines), <p>2 (line
' expenses), <p>3 (expenses), <p>12 (addresses), I<p>1 (batch numbers).
Imports System.Reflection

''' <summary>
''' Imitates the Business One marketing documents on top of a database. The header class builds its
''' lines, expenses, batch numbers, tax and address extensions and special lines in its constructor,
''' and binds each one to a table of the family chosen by TablePrefix. Loading a document reads its
''' &lt;p&gt;12 row into both the tax and the address views. Saving writes that row once, after
''' merging the two views.
''' </summary>
Public Interface IDocuments
    ReadOnly Property DocEntry As Integer
    Property DocNum As Integer
    Property Series As Integer
    Property SeriesString As String
    Property CardCode As String
    Property CardName As String
    Property DocDate As Date
    Property DocDueDate As Date
    Property TaxDate As Date
    Property Address As String
    Property Address2 As String
    Property ShipToCode As String
    Property PayToCode As String
    <Column("DocSubType")> Property DocumentSubType As BoDocumentSubType
    <Column("Handwrtten")> Property HandWritten As BoYesNoEnum
    Property WareHouseUpdateType As BoDocWhsUpdateTypes
    <Column("Installmnt")> Property NumberOfInstallments As Integer
    <Column("CntctCode")> Property ContactPersonCode As Integer
    <Column("SlpCode")> Property SalesPersonCode As Integer
    <Column("PeyMethod")> Property PaymentMethod As String
    <Column("DiscPrcnt")> Property DiscountPercent As Double
    <Column("AtcEntry")> Property AttachmentEntry As Integer
    <Column("CANCELED")> ReadOnly Property Cancelled As BoYesNoEnum
    ReadOnly Property Lines As Document_Lines
    ReadOnly Property Expenses As DocumentsAdditionalExpenses
    ReadOnly Property TaxExtension As TaxExtension
    ReadOnly Property AddressExtension As AddressExtension
    ReadOnly Property SpecialLines As Document_SpecialLines
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Browser As DataBrowser
    Function GetByKey(ByVal DocEntry As Integer) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function Cancel() As Integer
    Function GetAsXML() As String
    Sub SaveXML(ByRef FileName As String)
    Function UpdateFromXML(ByVal FileName As String) As Integer
End Interface

Public Interface Documents
    Inherits IDocuments
End Interface

Public Interface IDocument_Lines
    ReadOnly Property LineNum As Integer
    <Column("VisOrder")> ReadOnly Property VisualOrder As Integer
    Property ItemCode As String
    <Column("Dscription")> Property ItemDescription As String
    Property Quantity As Double
    Property Price As Double
    <Column("PriceBefDi")> Property UnitPrice As Double
    <Column("DiscPrcnt")> Property DiscountPercent As Double
    Property LineTotal As Double
    Property Weight1 As Double
    Property ShipToCode As String
    Property TreeType As BoItemTreeTypes
    ReadOnly Property LineStatus As BoStatus
    ReadOnly Property Expenses As Document_LinesAdditionalExpenses
    ReadOnly Property BatchNumbers As BatchNumbers
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
    Sub Delete()
End Interface

Public Interface Document_Lines
    Inherits IDocument_Lines
End Interface

Public Interface IDocumentsAdditionalExpenses
    <Column("ExpnsCode")> Property ExpenseCode As Integer
    Property LineTotal As Double
End Interface

Public Interface DocumentsAdditionalExpenses
    Inherits IDocumentsAdditionalExpenses
End Interface

Public Interface IDocument_LinesAdditionalExpenses
    <Column("ExpnsCode")> Property ExpenseCode As Integer
    Property LineTotal As Double
    <Column("LineNum")> ReadOnly Property LineNumber As Integer
End Interface

Public Interface Document_LinesAdditionalExpenses
    Inherits IDocument_LinesAdditionalExpenses
End Interface

Public Interface IBatchNumbers
    <Column("BatchNum")> Property BatchNumber As String
    Property Quantity As Double
    <Column("BaseLinNum")> Property BaseLineNumber As Integer
End Interface

Public Interface BatchNumbers
    Inherits IBatchNumbers
End Interface

Public Interface ITaxExtension
    Property StreetS As String
    Property BlockS As String
    Property BuildingS As String
    Property CityS As String
    Property ZipCodeS As String
    Property StateS As String
    Property CountryS As String
    Property StreetB As String
    Property BlockB As String
    Property BuildingB As String
    Property CityB As String
    Property ZipCodeB As String
    Property StateB As String
    Property CountryB As String
End Interface

Public Interface TaxExtension
    Inherits ITaxExtension
End Interface

Public Interface IAddressExtension
    <Column("StreetS")> Property ShipToStreet As String
    <Column("StreetNoS")> Property ShipToStreetNo As String
    <Column("BlockS")> Property ShipToBlock As String
    <Column("BuildingS")> Property ShipToBuilding As String
    <Column("CityS")> Property ShipToCity As String
    <Column("ZipCodeS")> Property ShipToZipCode As String
    <Column("CountyS")> Property ShipToCounty As String
    <Column("StateS")> Property ShipToState As String
    <Column("CountryS")> Property ShipToCountry As String
    <Column("Address2S")> Property ShipToAddress2 As String
    <Column("Address3S")> Property ShipToAddress3 As String
    <Column("GlbLocNumS")> Property ShipToGlobalLocationNumber As String
    <Column("StreetB")> Property BillToStreet As String
    <Column("StreetNoB")> Property BillToStreetNo As String
    <Column("BlockB")> Property BillToBlock As String
    <Column("BuildingB")> Property BillToBuilding As String
    <Column("CityB")> Property BillToCity As String
    <Column("ZipCodeB")> Property BillToZipCode As String
    <Column("CountyB")> Property BillToCounty As String
    <Column("StateB")> Property BillToState As String
    <Column("CountryB")> Property BillToCountry As String
    <Column("Address2B")> Property BillToAddress2 As String
    <Column("Address3B")> Property BillToAddress3 As String
    <Column("GlbLocNumB")> Property BillToGlobalLocationNumber As String
End Interface

Public Interface AddressExtension
    Inherits IAddressExtension
End Interface

Public Interface IDocument_SpecialLines
    Property AfterLineNumber As Integer
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
End Interface

Public Interface Document_SpecialLines
    Inherits IDocument_SpecialLines
End Interface

Public Class DocumentsClass
    Inherits BusinessObject
    Implements Documents

    ' Table family of each document type.
    Friend Shared ReadOnly TablePrefix As New Dictionary(Of BoObjectTypes, String) From {
        {BoObjectTypes.oInvoices, "INV"}, {BoObjectTypes.oCreditNotes, "RIN"}, {BoObjectTypes.oDeliveryNotes, "DLN"},
        {BoObjectTypes.oReturns, "RDN"}, {BoObjectTypes.oOrders, "RDR"}, {BoObjectTypes.oQuotations, "QUT"},
        {BoObjectTypes.oPurchaseInvoices, "PCH"}, {BoObjectTypes.oPurchaseCreditNotes, "RPC"}, {BoObjectTypes.oPurchaseDeliveryNotes, "PDN"},
        {BoObjectTypes.oPurchaseReturns, "RPD"}, {BoObjectTypes.oPurchaseOrders, "POR"}, {BoObjectTypes.oInventoryGenEntry, "IGN"},
        {BoObjectTypes.oInventoryGenExit, "IGE"}, {BoObjectTypes.oDrafts, "DRF"}}

    Private ReadOnly Prefix As String
    ' The address row (p12) as read, to tell which of the two views of it the caller changed.
    Private LoadedAddress As Dictionary(Of String, Object)

    Friend Sub New(company As CompanyClass, objectType As BoObjectTypes)
        MyBase.New(company, objectType, GetType(IDocuments), "O" & TablePrefix(objectType), "DocEntry")
        Prefix = TablePrefix(objectType)
        AutoKey = True
        _Lines = New Document_LinesClass(company, Prefix)
        _Expenses = New DocumentsAdditionalExpensesClass(company, Prefix)
        _TaxExtension = New TaxExtensionClass(company, Prefix)
        _AddressExtension = New AddressExtensionClass(company, Prefix)
        _SpecialLines = New Document_SpecialLinesClass(company)
        DocDate = Today
        DocDueDate = Today
        TaxDate = Today
    End Sub

    Public ReadOnly Property DocEntry As Integer Implements IDocuments.DocEntry
    Public Property DocNum As Integer Implements IDocuments.DocNum
    Public Property Series As Integer Implements IDocuments.Series
    Public Property SeriesString As String Implements IDocuments.SeriesString
    Public Property CardCode As String Implements IDocuments.CardCode
    Public Property CardName As String Implements IDocuments.CardName
    Public Property DocDate As Date Implements IDocuments.DocDate
    Public Property DocDueDate As Date Implements IDocuments.DocDueDate
    Public Property TaxDate As Date Implements IDocuments.TaxDate
    Public Property Address As String Implements IDocuments.Address
    Public Property Address2 As String Implements IDocuments.Address2
    Public Property ShipToCode As String Implements IDocuments.ShipToCode
    Public Property PayToCode As String Implements IDocuments.PayToCode
    Public Property DocumentSubType As BoDocumentSubType = BoDocumentSubType.bod_None Implements IDocuments.DocumentSubType
    Public Property HandWritten As BoYesNoEnum = BoYesNoEnum.tNO Implements IDocuments.HandWritten
    Public Property WareHouseUpdateType As BoDocWhsUpdateTypes = BoDocWhsUpdateTypes.dwh_No Implements IDocuments.WareHouseUpdateType
    Public Property NumberOfInstallments As Integer = 1 Implements IDocuments.NumberOfInstallments
    Public Property ContactPersonCode As Integer Implements IDocuments.ContactPersonCode
    Public Property SalesPersonCode As Integer = -1 Implements IDocuments.SalesPersonCode
    Public Property PaymentMethod As String Implements IDocuments.PaymentMethod
    Public Property DiscountPercent As Double Implements IDocuments.DiscountPercent
    Public Property AttachmentEntry As Integer Implements IDocuments.AttachmentEntry
    Public ReadOnly Property Cancelled As BoYesNoEnum Implements IDocuments.Cancelled
    Public ReadOnly Property Lines As Document_Lines Implements IDocuments.Lines
    Public ReadOnly Property Expenses As DocumentsAdditionalExpenses Implements IDocuments.Expenses
    Public ReadOnly Property TaxExtension As TaxExtension Implements IDocuments.TaxExtension
    Public ReadOnly Property AddressExtension As AddressExtension Implements IDocuments.AddressExtension
    Public ReadOnly Property SpecialLines As Document_SpecialLines Implements IDocuments.SpecialLines

    Public ReadOnly Property UserFields As UserFields Implements IDocuments.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Browser As DataBrowser Implements IDocuments.Browser
        Get
            Return New DataBrowserClass(Me)
        End Get
    End Property

    Public Function GetByKey(ByVal DocEntry As Integer) As Boolean Implements IDocuments.GetByKey
        Return LoadByKey(DocEntry)
    End Function

    Friend Overrides Sub AfterLoad()
        LoadedAddress = Nothing
        Dim r As QueryResult = Comp.Run("SELECT * FROM " & CompanyClass.Q(Prefix & "12") & " WHERE ""DocEntry"" = @p0", LoadedKey(0))
        If r.Rows.Count = 0 Then Return
        LoadedAddress = RowOf(r, 0)
        CType(TaxExtension, TaxExtensionClass).LoadRows({LoadedAddress}.ToList())
        CType(AddressExtension, AddressExtensionClass).LoadRows({LoadedAddress}.ToList())
    End Sub

    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(CardCode) AndAlso ObjectType <> BoObjectTypes.oInventoryGenEntry AndAlso ObjectType <> BoObjectTypes.oInventoryGenExit Then
            Return "Le code du partenaire (CardCode) est obligatoire"
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A new document takes the next DocEntry and DocNum, and its card name.
    ''' </summary>
    Friend Overrides Sub BeforeAdd()
        MyBase.BeforeAdd()
        _Cancelled = BoYesNoEnum.tNO
        ' A manual number (HandWritten) is kept; otherwise the document takes the next one.
        If HandWritten <> BoYesNoEnum.tYES OrElse DocNum = 0 Then DocNum = CInt(Comp.Scalar("SELECT COALESCE(MAX(""DocNum""), 0) + 1 FROM " & CompanyClass.Q(Table)))
        If String.IsNullOrEmpty(CardName) AndAlso Not String.IsNullOrEmpty(CardCode) Then CardName = CStr(If(Comp.Scalar("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode"" = @p0", CardCode), ""))
    End Sub

    ''' <summary>
    ''' Lines as the generic objects write them; the address row once, from both of its views:
    ''' a value the address extension changed wins over the tax extension's.
    ''' </summary>
    Friend Overrides Sub SaveLines(key As Object())
        MyBase.SaveLines(key)
        Dim tax As TaxExtensionClass = CType(TaxExtension, TaxExtensionClass)
        Dim adr As AddressExtensionClass = CType(AddressExtension, AddressExtensionClass)
        Dim row As Dictionary(Of String, Object) = tax.RowValues()
        For Each kv In adr.RowValues()
            Dim loaded As Object = Nothing
            Dim changed As Boolean = LoadedAddress Is Nothing OrElse Not LoadedAddress.TryGetValue(kv.Key, loaded) OrElse Not Equals(If(loaded Is DBNull.Value, "", loaded), If(kv.Value Is DBNull.Value, "", kv.Value))
            If changed AndAlso (Not row.ContainsKey(kv.Key) OrElse Not (kv.Value Is DBNull.Value OrElse CStr(kv.Value) = "")) Then row(kv.Key) = kv.Value
        Next
        row("DocEntry") = key(0)
        Comp.Run("DELETE FROM " & CompanyClass.Q(Prefix & "12") & " WHERE ""DocEntry"" = @p0", key(0))
        Insert(Prefix & "12", row)
        LoadedAddress = row
    End Sub

    Public Function Add() As Integer Implements IDocuments.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IDocuments.Update
        Return UpdateObject()
    End Function

    ''' <summary>
    ''' Cancels the document read: it is marked cancelled and its lines closed.
    ''' </summary>
    Public Function Cancel() As Integer Implements IDocuments.Cancel
        Try
            If LoadedKey Is Nothing Then Return Comp.SetError(CompanyClass.ErrNotFound, "Aucun enregistrement correspondant trouvé (ODBC -2028)")
            If Cancelled = BoYesNoEnum.tYES Then Return Comp.SetError(CompanyClass.ErrGeneral, "Document déjà annulé")
            Comp.Run("UPDATE " & CompanyClass.Q(Table) & " SET ""CANCELED"" = 'Y' WHERE ""DocEntry"" = @p0", LoadedKey(0))
            Comp.Run("UPDATE " & CompanyClass.Q(Prefix & "1") & " SET ""LineStatus"" = 'C' WHERE ""DocEntry"" = @p0", LoadedKey(0))
            _Cancelled = BoYesNoEnum.tYES
            Return Comp.SetError(0, "")
        Catch ex As Exception
            Return Comp.SetError(CompanyClass.ErrStatement, ex.Message)
        End Try
    End Function

    Public Function GetAsXML() As String Implements IDocuments.GetAsXML
        Return GetXml()
    End Function

    Public Sub SaveXML(ByRef FileName As String) Implements IDocuments.SaveXML
        SaveXmlTo(FileName)
    End Sub

    Public Function UpdateFromXML(ByVal FileName As String) As Integer Implements IDocuments.UpdateFromXML
        Return UpdateFromXmlText(FileName)
    End Function
End Class

Public Class Document_LinesClass
    Inherits DataLines
    Implements Document_Lines

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(IDocument_Lines), prefix & "1", "DocEntry", "LineNum")
        _Expenses = New Document_LinesAdditionalExpensesClass(company, prefix)
        _BatchNumbers = New BatchNumbersClass(company, prefix)
        TakeBlank()
    End Sub

    Public ReadOnly Property LineNum As Integer Implements IDocument_Lines.LineNum
    Public ReadOnly Property VisualOrder As Integer Implements IDocument_Lines.VisualOrder
    Public Property ItemCode As String Implements IDocument_Lines.ItemCode
    Public Property ItemDescription As String Implements IDocument_Lines.ItemDescription
    Public Property Quantity As Double Implements IDocument_Lines.Quantity
    Public Property Price As Double Implements IDocument_Lines.Price
    Public Property UnitPrice As Double Implements IDocument_Lines.UnitPrice
    Public Property DiscountPercent As Double Implements IDocument_Lines.DiscountPercent
    Public Property LineTotal As Double Implements IDocument_Lines.LineTotal
    Public Property Weight1 As Double Implements IDocument_Lines.Weight1
    Public Property ShipToCode As String Implements IDocument_Lines.ShipToCode
    Public Property TreeType As BoItemTreeTypes = BoItemTreeTypes.iNotATree Implements IDocument_Lines.TreeType
    Public ReadOnly Property LineStatus As BoStatus = BoStatus.bost_Open Implements IDocument_Lines.LineStatus
    Public ReadOnly Property Expenses As Document_LinesAdditionalExpenses Implements IDocument_Lines.Expenses
    Public ReadOnly Property BatchNumbers As BatchNumbers Implements IDocument_Lines.BatchNumbers

    Public ReadOnly Property UserFields As UserFields Implements IDocument_Lines.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IDocument_Lines.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IDocument_Lines.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IDocument_Lines.Add
        AddLine()
        _VisualOrder = LineCount - 1
    End Sub

    Public Sub Delete() Implements IDocument_Lines.Delete
        DeleteLine()
    End Sub
End Class

Public Class DocumentsAdditionalExpensesClass
    Inherits DataLines
    Implements DocumentsAdditionalExpenses

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(IDocumentsAdditionalExpenses), prefix & "3", "DocEntry", "LineNum")
        TakeBlank()
    End Sub

    Public Property ExpenseCode As Integer Implements IDocumentsAdditionalExpenses.ExpenseCode
    Public Property LineTotal As Double Implements IDocumentsAdditionalExpenses.LineTotal
End Class

Public Class Document_LinesAdditionalExpensesClass
    Inherits DataLines
    Implements Document_LinesAdditionalExpenses

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(IDocument_LinesAdditionalExpenses), prefix & "2", "DocEntry", "GroupNum", "LineNum", "LineNumber")
        TakeBlank()
    End Sub

    Public Property ExpenseCode As Integer Implements IDocument_LinesAdditionalExpenses.ExpenseCode
    Public Property LineTotal As Double Implements IDocument_LinesAdditionalExpenses.LineTotal
    Public ReadOnly Property LineNumber As Integer Implements IDocument_LinesAdditionalExpenses.LineNumber
End Class

Public Class BatchNumbersClass
    Inherits DataLines
    Implements BatchNumbers

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(IBatchNumbers), "I" & prefix & "1", "DocEntry", "LineNum", "BaseLinNum", "BaseLineNumber")
        TakeBlank()
    End Sub

    Public Property BatchNumber As String Implements IBatchNumbers.BatchNumber
    Public Property Quantity As Double Implements IBatchNumbers.Quantity
    Public Property BaseLineNumber As Integer Implements IBatchNumbers.BaseLineNumber
End Class

''' <summary>
''' The address row of a document seen by its tax fields; saved by the document with the address
''' extension (same row).
''' </summary>
Public Class TaxExtensionClass
    Inherits DataLines
    Implements TaxExtension

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(ITaxExtension), prefix & "12")
        TakeBlank()
    End Sub

    Public Property StreetS As String Implements ITaxExtension.StreetS
    Public Property BlockS As String Implements ITaxExtension.BlockS
    Public Property BuildingS As String Implements ITaxExtension.BuildingS
    Public Property CityS As String Implements ITaxExtension.CityS
    Public Property ZipCodeS As String Implements ITaxExtension.ZipCodeS
    Public Property StateS As String Implements ITaxExtension.StateS
    Public Property CountryS As String Implements ITaxExtension.CountryS
    Public Property StreetB As String Implements ITaxExtension.StreetB
    Public Property BlockB As String Implements ITaxExtension.BlockB
    Public Property BuildingB As String Implements ITaxExtension.BuildingB
    Public Property CityB As String Implements ITaxExtension.CityB
    Public Property ZipCodeB As String Implements ITaxExtension.ZipCodeB
    Public Property StateB As String Implements ITaxExtension.StateB
    Public Property CountryB As String Implements ITaxExtension.CountryB
End Class

Public Class AddressExtensionClass
    Inherits DataLines
    Implements AddressExtension

    Friend Sub New(company As CompanyClass, prefix As String)
        MyBase.New(company, GetType(IAddressExtension), prefix & "12")
        TakeBlank()
    End Sub

    Public Property ShipToStreet As String Implements IAddressExtension.ShipToStreet
    Public Property ShipToStreetNo As String Implements IAddressExtension.ShipToStreetNo
    Public Property ShipToBlock As String Implements IAddressExtension.ShipToBlock
    Public Property ShipToBuilding As String Implements IAddressExtension.ShipToBuilding
    Public Property ShipToCity As String Implements IAddressExtension.ShipToCity
    Public Property ShipToZipCode As String Implements IAddressExtension.ShipToZipCode
    Public Property ShipToCounty As String Implements IAddressExtension.ShipToCounty
    Public Property ShipToState As String Implements IAddressExtension.ShipToState
    Public Property ShipToCountry As String Implements IAddressExtension.ShipToCountry
    Public Property ShipToAddress2 As String Implements IAddressExtension.ShipToAddress2
    Public Property ShipToAddress3 As String Implements IAddressExtension.ShipToAddress3
    Public Property ShipToGlobalLocationNumber As String Implements IAddressExtension.ShipToGlobalLocationNumber
    Public Property BillToStreet As String Implements IAddressExtension.BillToStreet
    Public Property BillToStreetNo As String Implements IAddressExtension.BillToStreetNo
    Public Property BillToBlock As String Implements IAddressExtension.BillToBlock
    Public Property BillToBuilding As String Implements IAddressExtension.BillToBuilding
    Public Property BillToCity As String Implements IAddressExtension.BillToCity
    Public Property BillToZipCode As String Implements IAddressExtension.BillToZipCode
    Public Property BillToCounty As String Implements IAddressExtension.BillToCounty
    Public Property BillToState As String Implements IAddressExtension.BillToState
    Public Property BillToCountry As String Implements IAddressExtension.BillToCountry
    Public Property BillToAddress2 As String Implements IAddressExtension.BillToAddress2
    Public Property BillToAddress3 As String Implements IAddressExtension.BillToAddress3
    Public Property BillToGlobalLocationNumber As String Implements IAddressExtension.BillToGlobalLocationNumber
End Class

''' <summary>
''' Text lines placed between item lines; kept with the document in memory.
''' </summary>
Public Class Document_SpecialLinesClass
    Inherits DataLines
    Implements Document_SpecialLines

    Friend Sub New(company As CompanyClass)
        ' With no table, special lines are never written to or read from the database in this
        ' stub. Business One stores a document's text lines with the document.
        MyBase.New(company, GetType(IDocument_SpecialLines), Nothing)
        TakeBlank()
    End Sub

    Public Property AfterLineNumber As Integer Implements IDocument_SpecialLines.AfterLineNumber

    Public ReadOnly Property Count As Integer Implements IDocument_SpecialLines.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IDocument_SpecialLines.SetCurrentLine
        GoToLine(LineNum)
    End Sub
End Class
