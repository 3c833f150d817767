' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the other business objects the code
' uses (business partners, service contracts, equipment cards, user queries and their
' categories, formatted searches, permission tree, messages), each on its SAP tables through the
' shared BusinessObject behaviour.
Imports System.Runtime.InteropServices

#Region "BusinessPartners"
''' <summary>
''' Each class keeps its values in auto-properties whose names, or Column attributes, match the
''' columns of one SAP table. It passes that table and its key columns to the BusinessObject or
''' DataLines base, and GetByKey, Add, Update and GetAsXML hand straight to the base. The Check
''' overrides return a French message for invalid data, and several first look up a referenced row
''' with Comp.Scalar. Child collections such as addresses or contract lines are built once in the
''' owner's constructor and start on a blank line from TakeBlank. UserFields and Browser build a new
''' wrapper on every read.
''' </summary>
Public Interface IBusinessPartners
    Property CardCode As String
    Property CardName As String
    Property CardType As BoCardTypes
    <Column("CntctPrsn")> Property ContactPerson As String
    <Column("DflAccount")> Property DefaultAccount As String
    <Column("BankCode")> Property DefaultBankCode As String
    <Column("DflBranch")> Property DefaultBranch As String
    <Column("BankCountr")> Property BankCountry As String
    <Column("PymCode")> Property PeymentMethodCode As String
    <Column("PaymBlock")> Property PaymentBlock As BoYesNoEnum
    <Column("PyBlckDesc")> Property PaymentBlockDescription As Integer
    <Column("ShipToDef")> Property ShipToDefault As String
    <Column("BillToDef")> Property BilltoDefault As String
    ReadOnly Property Addresses As BPAddresses
    ReadOnly Property ContactEmployees As ContactEmployees
    ReadOnly Property DiscountGroups As DiscountGroups
    ReadOnly Property BPBankAccounts As BPBankAccounts
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Browser As DataBrowser
    Function GetByKey(ByVal CardCode As String) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function GetAsXML() As String
End Interface

Public Interface BusinessPartners
    Inherits IBusinessPartners
End Interface

Public Interface IBPAddresses
    <Column("Address")> Property AddressName As String
    <Column("AdresType")> Property AddressType As BoAddressType
    Property Street As String
    Property StreetNo As String
    Property Block As String
    <Column("Building")> Property BuildingFloorRoom As String
    Property ZipCode As String
    Property City As String
    Property County As String
    Property State As String
    Property Country As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
    Sub Delete()
End Interface

Public Interface BPAddresses
    Inherits IBPAddresses
End Interface

Public Interface IContactEmployees
    Property Name As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
    Sub Delete()
End Interface

Public Interface ContactEmployees
    Inherits IContactEmployees
End Interface

Public Interface IDiscountGroups
    <Column("ObjType")> Property BaseObjectType As DiscountGroupBaseObjectEnum
    <Column("ObjKey")> Property ObjectEntry As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
    Sub Delete()
End Interface

Public Interface DiscountGroups
    Inherits IDiscountGroups
End Interface

Public Interface IBPBankAccounts
    <Column("CardCode")> Property BPCode As String
    Property BankCode As String
    <Column("Account")> Property AccountNo As String
    Property Branch As String
    Property Country As String
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
End Interface

Public Interface BPBankAccounts
    Inherits IBPBankAccounts
End Interface

Public Class BusinessPartnersClass
    Inherits BusinessObject
    Implements BusinessPartners

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oBusinessPartners, GetType(IBusinessPartners), "OCRD", "CardCode")
        _Addresses = New BPAddressesClass(company)
        _ContactEmployees = New ContactEmployeesClass(company)
        _DiscountGroups = New DiscountGroupsClass(company)
        _BPBankAccounts = New BPBankAccountsClass(company)
    End Sub

    Public Property CardCode As String Implements IBusinessPartners.CardCode
    Public Property CardName As String Implements IBusinessPartners.CardName
    Public Property CardType As BoCardTypes = BoCardTypes.cCustomer Implements IBusinessPartners.CardType
    Public Property ContactPerson As String Implements IBusinessPartners.ContactPerson
    Public Property DefaultAccount As String Implements IBusinessPartners.DefaultAccount
    Public Property DefaultBankCode As String Implements IBusinessPartners.DefaultBankCode
    Public Property DefaultBranch As String Implements IBusinessPartners.DefaultBranch
    Public Property BankCountry As String Implements IBusinessPartners.BankCountry
    Public Property PeymentMethodCode As String Implements IBusinessPartners.PeymentMethodCode
    Public Property PaymentBlock As BoYesNoEnum = BoYesNoEnum.tNO Implements IBusinessPartners.PaymentBlock
    Public Property PaymentBlockDescription As Integer Implements IBusinessPartners.PaymentBlockDescription
    Public Property ShipToDefault As String Implements IBusinessPartners.ShipToDefault
    Public Property BilltoDefault As String Implements IBusinessPartners.BilltoDefault
    Public ReadOnly Property Addresses As BPAddresses Implements IBusinessPartners.Addresses
    Public ReadOnly Property ContactEmployees As ContactEmployees Implements IBusinessPartners.ContactEmployees
    Public ReadOnly Property DiscountGroups As DiscountGroups Implements IBusinessPartners.DiscountGroups
    Public ReadOnly Property BPBankAccounts As BPBankAccounts Implements IBusinessPartners.BPBankAccounts

    Public ReadOnly Property UserFields As UserFields Implements IBusinessPartners.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Browser As DataBrowser Implements IBusinessPartners.Browser
        Get
            Return New DataBrowserClass(Me)
        End Get
    End Property

    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(CardCode) Then Return "Le code du partenaire (CardCode) est obligatoire"
        Return Nothing
    End Function

    Public Function GetByKey(ByVal CardCode As String) As Boolean Implements IBusinessPartners.GetByKey
        Return LoadByKey(CardCode)
    End Function

    Public Function Add() As Integer Implements IBusinessPartners.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IBusinessPartners.Update
        Return UpdateObject()
    End Function

    Public Function GetAsXML() As String Implements IBusinessPartners.GetAsXML
        Return GetXml()
    End Function
End Class

Public Class BPAddressesClass
    Inherits DataLines
    Implements BPAddresses

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IBPAddresses), "CRD1", "CardCode", "LineNum")
        TakeBlank()
    End Sub

    Public Property AddressName As String Implements IBPAddresses.AddressName
    Public Property AddressType As BoAddressType = BoAddressType.bo_BillTo Implements IBPAddresses.AddressType
    Public Property Street As String Implements IBPAddresses.Street
    Public Property StreetNo As String Implements IBPAddresses.StreetNo
    Public Property Block As String Implements IBPAddresses.Block
    Public Property BuildingFloorRoom As String Implements IBPAddresses.BuildingFloorRoom
    Public Property ZipCode As String Implements IBPAddresses.ZipCode
    Public Property City As String Implements IBPAddresses.City
    Public Property County As String Implements IBPAddresses.County
    Public Property State As String Implements IBPAddresses.State
    Public Property Country As String Implements IBPAddresses.Country

    Public ReadOnly Property Count As Integer Implements IBPAddresses.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IBPAddresses.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IBPAddresses.Add
        AddLine()
    End Sub

    Public Sub Delete() Implements IBPAddresses.Delete
        DeleteLine()
    End Sub
End Class

Public Class ContactEmployeesClass
    Inherits DataLines
    Implements ContactEmployees

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IContactEmployees), "OCPR", "CardCode", "CntctCode")
        TakeBlank()
    End Sub

    Public Property Name As String Implements IContactEmployees.Name

    Public ReadOnly Property Count As Integer Implements IContactEmployees.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IContactEmployees.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IContactEmployees.Add
        AddLine()
    End Sub

    Public Sub Delete() Implements IContactEmployees.Delete
        DeleteLine()
    End Sub
End Class

Public Class DiscountGroupsClass
    Inherits DataLines
    Implements DiscountGroups

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IDiscountGroups), "OSPG", "CardCode", "LineNum")
        TakeBlank()
    End Sub

    Public Property BaseObjectType As DiscountGroupBaseObjectEnum = DiscountGroupBaseObjectEnum.dgboItemGroups Implements IDiscountGroups.BaseObjectType
    Public Property ObjectEntry As String Implements IDiscountGroups.ObjectEntry

    ''' <summary>
    ''' A partner without discount groups has none: its blank line is not counted (callers read the
    ''' entry of each line they count).
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IDiscountGroups.Count
        Get
            If LineCount = 1 AndAlso IsBlank(Snapshot()) Then Return 0
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IDiscountGroups.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IDiscountGroups.Add
        AddLine()
    End Sub

    Public Sub Delete() Implements IDiscountGroups.Delete
        DeleteLine()
    End Sub
End Class

Public Class BPBankAccountsClass
    Inherits DataLines
    Implements BPBankAccounts

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IBPBankAccounts), "OCRB", "CardCode", "LineNum")
        TakeBlank()
    End Sub

    Public Property BPCode As String Implements IBPBankAccounts.BPCode
    Public Property BankCode As String Implements IBPBankAccounts.BankCode
    Public Property AccountNo As String Implements IBPBankAccounts.AccountNo
    Public Property Branch As String Implements IBPBankAccounts.Branch
    Public Property Country As String Implements IBPBankAccounts.Country

    ''' <summary>
    ''' Like the discount groups: a partner without bank accounts has none.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IBPBankAccounts.Count
        Get
            If LineCount = 1 AndAlso IsBlank(Snapshot()) Then Return 0
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IBPBankAccounts.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IBPBankAccounts.Add
        AddLine()
    End Sub
End Class
#End Region

#Region "ServiceContracts"
Public Interface IServiceContracts
    ReadOnly Property ContractID As Integer
    <Column("CstmrCode")> Property CustomerCode As String
    <Column("Descriptio")> Property Description As String
    <Column("CntrcType")> Property ContractType As BoContractTypes
    Property Status As BoSvcContractStatus
    <Column("SrvcType")> Property ServiceType As BoServiceTypes
    Property StartDate As Date
    Property EndDate As Date
    <Column("TermDate")> Property TerminationDate As Date
    Property Renewal As BoYesNoEnum
    Property RemindUnit As BoRemindUnits
    <Column("RemindVal")> Property ReminderTime As Integer
    <Column("ResolTime")> Property ResolutionTime As Integer
    <Column("ResolUnit")> Property ResolutionUnit As BoSvcEpxTimeUnits
    <Column("RespTime")> Property ResponseTime As Integer
    <Column("RespUnit")> Property ResponseUnit As BoSvcEpxTimeUnits
    <Column("InclHolid")> Property IncludeHolidays As BoYesNoEnum
    <Column("InclLabor")> Property IncludeLabor As BoYesNoEnum
    <Column("InclParts")> Property IncludeParts As BoYesNoEnum
    <Column("InclTravel")> Property IncludeTravel As BoYesNoEnum
    <Column("MonEnable")> Property MondayEnabled As BoYesNoEnum
    <Column("MonStart")> Property MondayStart As Date
    <Column("MonEnd")> Property MondayEnd As Date
    <Column("TueEnable")> Property TuesdayEnabled As BoYesNoEnum
    <Column("TueStart")> Property TuesdayStart As Date
    <Column("TueEnd")> Property TuesdayEnd As Date
    <Column("WedEnable")> Property WednesdayEnabled As BoYesNoEnum
    <Column("WedStart")> Property WednesdayStart As Date
    <Column("WedEnd")> Property WednesdayEnd As Date
    <Column("ThuEnable")> Property ThursdayEnabled As BoYesNoEnum
    <Column("ThuStart")> Property ThursdayStart As Date
    <Column("ThuEnd")> Property ThursdayEnd As Date
    <Column("FriEnable")> Property FridayEnabled As BoYesNoEnum
    <Column("FriStart")> Property FridayStart As Date
    <Column("FriEnd")> Property FridayEnd As Date
    <Column("SatEnable")> Property SaturdayEnabled As BoYesNoEnum
    <Column("SatStart")> Property SaturdayStart As Date
    <Column("SatEnd")> Property SaturdayEnd As Date
    <Column("SunEnable")> Property SundayEnabled As BoYesNoEnum
    <Column("SunStart")> Property SundayStart As Date
    <Column("SunEnd")> Property SundayEnd As Date
    ReadOnly Property Lines As ServiceContract_Lines
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Browser As DataBrowser
    Function GetByKey(ByVal ContractID As Integer) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function GetAsXML() As String
End Interface

Public Interface ServiceContracts
    Inherits IServiceContracts
End Interface

Public Interface IServiceContract_Lines
    Property ItemCode As String
    <Column("ItmsGrpCod")> Property ItemGroup As Integer
    <Column("InternalSN")> Property InternalSerialNum As String
    <Column("ManufSN")> Property ManufacturerSerialNum As String
    Property StartDate As Date
    Property EndDate As Date
    <Column("TermDate")> Property TerminationDate As Date
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(ByVal LineNum As Integer)
    Sub Add()
End Interface

Public Interface ServiceContract_Lines
    Inherits IServiceContract_Lines
End Interface

Public Class ServiceContractsClass
    Inherits BusinessObject
    Implements ServiceContracts

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oServiceContracts, GetType(IServiceContracts), "OCTR", "ContractID")
        AutoKey = True
        _Lines = New ServiceContract_LinesClass(company)
    End Sub

    Public ReadOnly Property ContractID As Integer Implements IServiceContracts.ContractID
    Public Property CustomerCode As String Implements IServiceContracts.CustomerCode
    Public Property Description As String Implements IServiceContracts.Description
    Public Property ContractType As BoContractTypes = BoContractTypes.ct_Customer Implements IServiceContracts.ContractType
    Public Property Status As BoSvcContractStatus = BoSvcContractStatus.cts_Approved Implements IServiceContracts.Status
    Public Property ServiceType As BoServiceTypes = BoServiceTypes.st_Regular Implements IServiceContracts.ServiceType
    Public Property StartDate As Date Implements IServiceContracts.StartDate
    Public Property EndDate As Date Implements IServiceContracts.EndDate
    Public Property TerminationDate As Date Implements IServiceContracts.TerminationDate
    Public Property Renewal As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.Renewal
    Public Property RemindUnit As BoRemindUnits = BoRemindUnits.reu_Days Implements IServiceContracts.RemindUnit
    Public Property ReminderTime As Integer Implements IServiceContracts.ReminderTime
    Public Property ResolutionTime As Integer Implements IServiceContracts.ResolutionTime
    Public Property ResolutionUnit As BoSvcEpxTimeUnits = BoSvcEpxTimeUnits.stu_Hours Implements IServiceContracts.ResolutionUnit
    Public Property ResponseTime As Integer Implements IServiceContracts.ResponseTime
    Public Property ResponseUnit As BoSvcEpxTimeUnits = BoSvcEpxTimeUnits.stu_Hours Implements IServiceContracts.ResponseUnit
    Public Property IncludeHolidays As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.IncludeHolidays
    Public Property IncludeLabor As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.IncludeLabor
    Public Property IncludeParts As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.IncludeParts
    Public Property IncludeTravel As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.IncludeTravel
    Public Property MondayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.MondayEnabled
    Public Property MondayStart As Date Implements IServiceContracts.MondayStart
    Public Property MondayEnd As Date Implements IServiceContracts.MondayEnd
    Public Property TuesdayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.TuesdayEnabled
    Public Property TuesdayStart As Date Implements IServiceContracts.TuesdayStart
    Public Property TuesdayEnd As Date Implements IServiceContracts.TuesdayEnd
    Public Property WednesdayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.WednesdayEnabled
    Public Property WednesdayStart As Date Implements IServiceContracts.WednesdayStart
    Public Property WednesdayEnd As Date Implements IServiceContracts.WednesdayEnd
    Public Property ThursdayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.ThursdayEnabled
    Public Property ThursdayStart As Date Implements IServiceContracts.ThursdayStart
    Public Property ThursdayEnd As Date Implements IServiceContracts.ThursdayEnd
    Public Property FridayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.FridayEnabled
    Public Property FridayStart As Date Implements IServiceContracts.FridayStart
    Public Property FridayEnd As Date Implements IServiceContracts.FridayEnd
    Public Property SaturdayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.SaturdayEnabled
    Public Property SaturdayStart As Date Implements IServiceContracts.SaturdayStart
    Public Property SaturdayEnd As Date Implements IServiceContracts.SaturdayEnd
    Public Property SundayEnabled As BoYesNoEnum = BoYesNoEnum.tNO Implements IServiceContracts.SundayEnabled
    Public Property SundayStart As Date Implements IServiceContracts.SundayStart
    Public Property SundayEnd As Date Implements IServiceContracts.SundayEnd
    Public ReadOnly Property Lines As ServiceContract_Lines Implements IServiceContracts.Lines

    Public ReadOnly Property UserFields As UserFields Implements IServiceContracts.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Browser As DataBrowser Implements IServiceContracts.Browser
        Get
            Return New DataBrowserClass(Me)
        End Get
    End Property

    ''' <summary>
    ''' What SAP B1 checks on a contract: a customer, and a termination date when terminated.
    ''' </summary>
    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(CustomerCode) Then Return "Le code client du contrat est obligatoire"
        If Comp.Scalar("SELECT 1 FROM ""OCRD"" WHERE ""CardCode"" = @p0", CustomerCode) Is Nothing Then Return "Client " & CustomerCode & " introuvable"
        If Status = BoSvcContractStatus.cts_Terminated AndAlso (TerminationDate = #12/30/1899# OrElse TerminationDate = Date.MinValue) Then Return "Date de résiliation obligatoire pour un contrat résilié"
        Return Nothing
    End Function

    Public Function GetByKey(ByVal ContractID As Integer) As Boolean Implements IServiceContracts.GetByKey
        Return LoadByKey(ContractID)
    End Function

    Public Function Add() As Integer Implements IServiceContracts.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IServiceContracts.Update
        Return UpdateObject()
    End Function

    Public Function GetAsXML() As String Implements IServiceContracts.GetAsXML
        Return GetXml()
    End Function
End Class

Public Class ServiceContract_LinesClass
    Inherits DataLines
    Implements ServiceContract_Lines

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IServiceContract_Lines), "CTR1", "ContractID", "Line")
        FirstLine = 1
        TakeBlank()
    End Sub

    Public Property ItemCode As String Implements IServiceContract_Lines.ItemCode
    Public Property ItemGroup As Integer Implements IServiceContract_Lines.ItemGroup
    Public Property InternalSerialNum As String Implements IServiceContract_Lines.InternalSerialNum
    Public Property ManufacturerSerialNum As String Implements IServiceContract_Lines.ManufacturerSerialNum
    Public Property StartDate As Date Implements IServiceContract_Lines.StartDate
    Public Property EndDate As Date Implements IServiceContract_Lines.EndDate
    Public Property TerminationDate As Date Implements IServiceContract_Lines.TerminationDate

    Public ReadOnly Property UserFields As UserFields Implements IServiceContract_Lines.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IServiceContract_Lines.Count
        Get
            Return LineCount
        End Get
    End Property

    Public Sub SetCurrentLine(ByVal LineNum As Integer) Implements IServiceContract_Lines.SetCurrentLine
        GoToLine(LineNum)
    End Sub

    Public Sub Add() Implements IServiceContract_Lines.Add
        AddLine()
    End Sub
End Class
#End Region

#Region "CustomerEquipmentCards"
Public Interface ICustomerEquipmentCards
    <Column("insID")> ReadOnly Property EquipmentCardNum As Integer
    <Column("customer")> Property CustomerCode As String
    <Column("itemCode")> Property ItemCode As String
    <Column("internalSN")> Property InternalSerialNum As String
    <Column("instLction")> Property InstallLocation As String
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Browser As DataBrowser
    Function GetByKey(ByVal EquipmentCardNum As Integer) As Boolean
    Function Add() As Integer
    Function GetAsXML() As String
End Interface

Public Interface CustomerEquipmentCards
    Inherits ICustomerEquipmentCards
End Interface

Public Class CustomerEquipmentCardsClass
    Inherits BusinessObject
    Implements CustomerEquipmentCards

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oCustomerEquipmentCards, GetType(ICustomerEquipmentCards), "OINS", "insID")
        AutoKey = True
    End Sub

    Public ReadOnly Property EquipmentCardNum As Integer Implements ICustomerEquipmentCards.EquipmentCardNum
    Public Property CustomerCode As String Implements ICustomerEquipmentCards.CustomerCode
    Public Property ItemCode As String Implements ICustomerEquipmentCards.ItemCode
    Public Property InternalSerialNum As String Implements ICustomerEquipmentCards.InternalSerialNum
    Public Property InstallLocation As String Implements ICustomerEquipmentCards.InstallLocation

    Public ReadOnly Property UserFields As UserFields Implements ICustomerEquipmentCards.UserFields
        Get
            Return New UserFieldsClass(Me)
        End Get
    End Property

    Public ReadOnly Property Browser As DataBrowser Implements ICustomerEquipmentCards.Browser
        Get
            Return New DataBrowserClass(Me)
        End Get
    End Property

    Public Function GetByKey(ByVal EquipmentCardNum As Integer) As Boolean Implements ICustomerEquipmentCards.GetByKey
        Return LoadByKey(EquipmentCardNum)
    End Function

    Public Function Add() As Integer Implements ICustomerEquipmentCards.Add
        Return AddObject()
    End Function

    Public Function GetAsXML() As String Implements ICustomerEquipmentCards.GetAsXML
        Return GetXml()
    End Function
End Class
#End Region

#Region "User queries, categories and formatted searches"
Public Interface IUserQueries
    <Column("IntrnalKey")> ReadOnly Property InternalKey As Integer
    <Column("QCategory")> Property QueryCategory As Integer
    <Column("QName")> Property QueryDescription As String
    <Column("QString")> Property Query As String
    Function GetByKey(ByVal InternalKey As Integer, ByVal QueryCategory As Integer) As Boolean
    Function Add() As Integer
    Function Update() As Integer
End Interface

Public Interface UserQueries
    Inherits IUserQueries
End Interface

Public Class UserQueriesClass
    Inherits BusinessObject
    Implements UserQueries

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserQueries, GetType(IUserQueries), "OUQR", "IntrnalKey", "QCategory")
        AutoKey = True
    End Sub

    Public ReadOnly Property InternalKey As Integer Implements IUserQueries.InternalKey
    Public Property QueryCategory As Integer = -1 Implements IUserQueries.QueryCategory
    Public Property QueryDescription As String Implements IUserQueries.QueryDescription
    Public Property Query As String Implements IUserQueries.Query

    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(QueryDescription) Then Return "Nom de la requête non renseigné"
        If QueryCategory <> -1 AndAlso Comp.Scalar("SELECT 1 FROM ""OQCN"" WHERE ""CategoryId"" = @p0", QueryCategory) Is Nothing Then Return "Catégorie de requête " & QueryCategory.ToString & " introuvable"
        Return Nothing
    End Function

    Public Function GetByKey(ByVal InternalKey As Integer, ByVal QueryCategory As Integer) As Boolean Implements IUserQueries.GetByKey
        Return LoadByKey(InternalKey, QueryCategory)
    End Function

    Public Function Add() As Integer Implements IUserQueries.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IUserQueries.Update
        Return UpdateObject()
    End Function
End Class

Public Interface IQueryCategories
    <Column("CategoryId")> ReadOnly Property Code As Integer
    <Column("CatName")> Property Name As String
    Function Add() As Integer
End Interface

Public Interface QueryCategories
    Inherits IQueryCategories
End Interface

Public Class QueryCategoriesClass
    Inherits BusinessObject
    Implements QueryCategories

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oQueryCategories, GetType(IQueryCategories), "OQCN", "CategoryId")
        AutoKey = True
    End Sub

    Public ReadOnly Property Code As Integer Implements IQueryCategories.Code
    Public Property Name As String Implements IQueryCategories.Name

    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(Name) Then Return "Nom de la catégorie non renseigné"
        Return Nothing
    End Function

    Public Function Add() As Integer Implements IQueryCategories.Add
        Return AddObject()
    End Function
End Class

Public Interface IFormattedSearches
    <Column("IndexID")> ReadOnly Property Index As Integer
    Property FormID As String
    Property ItemID As String
    <Column("ColID")> Property ColumnID As String
    <Column("ActionT")> Property Action As BoFormattedSearchActionEnum
    <Column("QueryId")> Property QueryID As Integer
    Property Refresh As BoYesNoEnum
    Property FieldID As String
    Property ByField As BoYesNoEnum
    Function GetByKey(ByVal Index As Integer) As Boolean
    Function Add() As Integer
    Function Update() As Integer
End Interface

Public Interface FormattedSearches
    Inherits IFormattedSearches
End Interface

Public Class FormattedSearchesClass
    Inherits BusinessObject
    Implements FormattedSearches

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oFormattedSearches, GetType(IFormattedSearches), "CSHS", "IndexID")
        AutoKey = True
    End Sub

    Public ReadOnly Property Index As Integer Implements IFormattedSearches.Index
    Public Property FormID As String Implements IFormattedSearches.FormID
    Public Property ItemID As String Implements IFormattedSearches.ItemID
    Public Property ColumnID As String = "-1" Implements IFormattedSearches.ColumnID
    Public Property Action As BoFormattedSearchActionEnum = BoFormattedSearchActionEnum.bofsaNone Implements IFormattedSearches.Action
    Public Property QueryID As Integer Implements IFormattedSearches.QueryID
    Public Property Refresh As BoYesNoEnum = BoYesNoEnum.tNO Implements IFormattedSearches.Refresh
    Public Property FieldID As String Implements IFormattedSearches.FieldID
    Public Property ByField As BoYesNoEnum = BoYesNoEnum.tNO Implements IFormattedSearches.ByField

    ''' <summary>
    ''' A search needs its form and item, and the saved query it runs.
    ''' </summary>
    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(FormID) OrElse String.IsNullOrEmpty(ItemID) Then Return "Formulaire et élément de la recherche formatée obligatoires"
        If Action = BoFormattedSearchActionEnum.bofsaQuery AndAlso Comp.Scalar("SELECT 1 FROM ""OUQR"" WHERE ""IntrnalKey"" = @p0", QueryID) Is Nothing Then Return "Requête " & QueryID.ToString & " introuvable"
        Return Nothing
    End Function

    Public Function GetByKey(ByVal Index As Integer) As Boolean Implements IFormattedSearches.GetByKey
        Return LoadByKey(Index)
    End Function

    Public Function Add() As Integer Implements IFormattedSearches.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IFormattedSearches.Update
        Return UpdateObject()
    End Function
End Class
#End Region

#Region "UserPermissionTree"
Public Interface IUserPermissionTree
    <Column("AbsId")> Property PermissionID As String
    Property Name As String
    Property ParentID As String
    Property Options As BoUPTOptions
    ReadOnly Property UserPermissionForms As UserPermissionForms
    Function GetByKey(ByVal PermissionID As String) As Boolean
    Function Add() As Integer
    Function Update() As Integer
    Function Remove() As Integer
End Interface

Public Interface UserPermissionTree
    Inherits IUserPermissionTree
End Interface

Public Interface IUserPermissionForms
    Property FormType As String
End Interface

Public Interface UserPermissionForms
    Inherits IUserPermissionForms
End Interface

Public Class UserPermissionTreeClass
    Inherits BusinessObject
    Implements UserPermissionTree

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, BoObjectTypes.oUserPermissionTree, GetType(IUserPermissionTree), "OUPT", "AbsId")
        _UserPermissionForms = New UserPermissionFormsClass(company)
    End Sub

    Public Property PermissionID As String Implements IUserPermissionTree.PermissionID
    Public Property Name As String Implements IUserPermissionTree.Name
    Public Property ParentID As String Implements IUserPermissionTree.ParentID
    Public Property Options As BoUPTOptions = BoUPTOptions.bou_FullNone Implements IUserPermissionTree.Options
    Public ReadOnly Property UserPermissionForms As UserPermissionForms Implements IUserPermissionTree.UserPermissionForms

    ''' <summary>
    ''' A permission hangs under an existing parent (or at the top).
    ''' </summary>
    Friend Overrides Function Check() As String
        If String.IsNullOrEmpty(PermissionID) Then Return "Identifiant de l'autorisation non renseigné"
        If Not String.IsNullOrEmpty(ParentID) AndAlso Comp.Scalar("SELECT 1 FROM ""OUPT"" WHERE ""AbsId"" = @p0", ParentID) Is Nothing Then Return "Autorisation parente " & ParentID & " introuvable"
        Return Nothing
    End Function

    Public Function GetByKey(ByVal PermissionID As String) As Boolean Implements IUserPermissionTree.GetByKey
        Return LoadByKey(PermissionID)
    End Function

    Public Function Add() As Integer Implements IUserPermissionTree.Add
        Return AddObject()
    End Function

    Public Function Update() As Integer Implements IUserPermissionTree.Update
        Return UpdateObject()
    End Function

    ''' <summary>
    ''' Removes the permission and what users were given of it.
    ''' </summary>
    Public Function Remove() As Integer Implements IUserPermissionTree.Remove
        Dim id As String = PermissionID
        Dim result As Integer = RemoveObject()
        If result = 0 Then Comp.Run("DELETE FROM ""USR3"" WHERE ""PermId"" = @p0", id)
        Return result
    End Function
End Class

''' <summary>
''' Exposes only FormType, with no Add, Count or SetCurrentLine, unlike the DI API's
''' UserPermissionForms, where each form type is appended with Add.
''' </summary>
Public Class UserPermissionFormsClass
    Inherits DataLines
    Implements UserPermissionForms

    Friend Sub New(company As CompanyClass)
        MyBase.New(company, GetType(IUserPermissionForms), "UPT1", "AbsId", "LineNum")
        TakeBlank()
    End Sub

    Public Property FormType As String Implements IUserPermissionForms.FormType
End Class
#End Region
