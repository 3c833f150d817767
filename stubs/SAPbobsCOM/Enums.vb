' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the enumerations the code uses,
' with the values the SAP SDK documents. DbCode gives the code a value has in the SAP tables
' (CardType 'C', TreeType 'S'...), for the members the database stores as text.

<AttributeUsage(AttributeTargets.Field)>
Friend NotInheritable Class DbCodeAttribute
    Inherits Attribute
    Public ReadOnly Code As String
    Public Sub New(code As String)
        Me.Code = code
    End Sub
End Class

''' <summary>
''' Only the object types this program uses are listed here; the SAP enumeration has many more
''' members. Several enumerations below, such as BoSuppLangs and BoXmlExportTypes, likewise hold
''' only part of what SAP defines.
''' </summary>
Public Enum BoObjectTypes
    oBusinessPartners = 2
    oInvoices = 13
    oCreditNotes = 14
    oDeliveryNotes = 15
    oReturns = 16
    oOrders = 17
    oPurchaseInvoices = 18
    oPurchaseCreditNotes = 19
    oPurchaseDeliveryNotes = 20
    oPurchaseReturns = 21
    oPurchaseOrders = 22
    oQuotations = 23
    oInventoryGenEntry = 59
    oInventoryGenExit = 60
    oMessages = 81
    oUserQueries = 110
    oDrafts = 112
    oQueryCategories = 134
    oFormattedSearches = 136
    oUserFields = 152
    oUserTables = 153
    oUserKeys = 155
    oCustomerEquipmentCards = 176
    oServiceContracts = 190
    oUserObjectsMD = 206
    oUserPermissionTree = 214
    BoRecordset = 300
    BoBridge = 305
End Enum

Public Enum BoDataServerTypes
    dst_MSSQL = 1
    dst_MSSQL2005 = 4
    dst_MSSQL2008 = 6
    dst_MSSQL2012 = 7
    dst_MSSQL2014 = 8
    dst_HANADB = 9
    dst_MSSQL2016 = 10
    dst_MSSQL2017 = 11
    dst_MSSQL2019 = 15
End Enum

Public Enum BoSuppLangs
    ln_French = 22
End Enum

Public Enum BoFieldTypes
    <DbCode("A")> db_Alpha = 0
    <DbCode("M")> db_Memo = 1
    <DbCode("N")> db_Numeric = 2
    <DbCode("D")> db_Date = 3
    <DbCode("B")> db_Float = 4
End Enum

' The value of each sub type is the character code CUFD.EditType keeps.
Public Enum BoFldSubTypes
    <DbCode("")> st_None = 0
    <DbCode("#")> st_Phone = 35
    <DbCode("%")> st_Percentage = 37
    <DbCode("?")> st_Address = 63
    <DbCode("B")> st_Link = 66
    <DbCode("I")> st_Image = 73
    <DbCode("M")> st_Measurement = 77
    <DbCode("P")> st_Price = 80
    <DbCode("Q")> st_Quantity = 81
    <DbCode("R")> st_Rate = 82
    <DbCode("S")> st_Sum = 83
    <DbCode("T")> st_Time = 84
End Enum

Public Enum BoYesNoEnum
    <DbCode("N")> tNO = 0
    <DbCode("Y")> tYES = 1
End Enum

Public Enum BoWfTransOpt
    wf_Commit = 0
    wf_RollBack = 1
End Enum

Public Enum BoUTBTableType
    bott_NoObject = 0
    bott_MasterData = 1
    bott_MasterDataLines = 2
    bott_Document = 3
    bott_DocumentLines = 4
End Enum

Public Enum BoUDOObjType
    <DbCode("1")> boud_MasterData = 1
    <DbCode("3")> boud_Document = 3
End Enum

Public Enum BoXmlExportTypes
    xet_ExportImportMode = 3
End Enum

Public Enum BoItemTreeTypes
    <DbCode("N")> iNotATree = 0
    <DbCode("S")> iSalesTree = 2
    <DbCode("T")> iTemplateTree = 4
    <DbCode("I")> iIngredient = 5
End Enum

Public Enum BoDocumentSubType
    <DbCode("--")> bod_None = 0
End Enum

Public Enum BoDocWhsUpdateTypes
    dwh_No = 0
End Enum

Public Enum BoCardTypes
    <DbCode("C")> cCustomer = 0
    <DbCode("S")> cSupplier = 1
    <DbCode("L")> cLid = 2
End Enum

Public Enum BoStatus
    <DbCode("O")> bost_Open = 0
    <DbCode("C")> bost_Close = 1
End Enum

Public Enum BoContractTypes
    <DbCode("C")> ct_Customer = 0
    <DbCode("I")> ct_ItemGroup = 1
    <DbCode("S")> ct_SerialNumber = 2
End Enum

Public Enum BoSvcContractStatus
    <DbCode("A")> cts_Approved = 0
    <DbCode("F")> cts_Frozen = 1
    <DbCode("D")> cts_Draft = 2
    <DbCode("T")> cts_Terminated = 3
End Enum

Public Enum BoServiceTypes
    <DbCode("R")> st_Regular = 0
End Enum

Public Enum BoRemindUnits
    <DbCode("D")> reu_Days = 0
End Enum

Public Enum BoSvcEpxTimeUnits
    <DbCode("H")> stu_Hours = 0
End Enum

Public Enum BoFormattedSearchActionEnum
    <DbCode("N")> bofsaNone = 0
    <DbCode("Q")> bofsaQuery = 2
End Enum

Public Enum BoUPTOptions
    <DbCode("N")> bou_FullNone = 1
    <DbCode("R")> bou_FullReadNone = 2
    <DbCode("D")> bou_FullNoneData = 3
End Enum

' GetSystemPermission gives the value; ConvertEnumValueToValidValue the code the code compares
' with ("Y" full, "O" read only, "N" none).
Public Enum BoPermission
    <DbCode("Y")> boper_Full = 0
    <DbCode("O")> boper_ReadOnly = 1
    <DbCode("N")> boper_None = 2
End Enum

Public Enum BoAddressType
    <DbCode("S")> bo_ShipTo = 0
    <DbCode("B")> bo_BillTo = 1
End Enum

Public Enum DiscountGroupBaseObjectEnum
    <DbCode("I")> dgboItemGroups = 0
    <DbCode("P")> dgboItemProperties = 1
    <DbCode("M")> dgboManufacturer = 2
End Enum

Public Enum GeneralServiceDataInterfaces
    gsGeneralData = 0
End Enum
