' Shared type definitions for SBOTools: enums for logging level, SQL object kind, supported
' database server and where SQL settings are saved. Structures hold data about customer equipment
' cards and service contracts with their lines. Constant sets give SAP Business One form types,
' menu identifiers and document object type numbers.
Imports IXVINOR_ClassLib

Partial Public Class SBOTools

    ''' <summary>
    ''' Members run from LogNone to LogAll, so their underlying values 0 to 3 grow with how much is
    ''' logged; reordering them changes any numeric comparison of levels.
    ''' </summary>
    Public Enum EnumLogType
        LogNone
        LogError
        LogWarningAndError
        LogAll
    End Enum

    Public Enum Sql_Object_Type
        Fonction
        Procedure
        Vue
        Table
        TableType
    End Enum

    Public Enum SupportedServerType
        HANA
        MSSQL
        ''' <summary>
        ''' MSSQL_AND_HANA is its own member, not a combination of flags: the values are 0, 1 and 2,
        ''' with no Flags attribute.
        ''' </summary>
        MSSQL_AND_HANA
    End Enum

    Public Enum enSQLSaveMode
        Local_Registre
        Global_Registre
        Database
        Auto
    End Enum
    ''' <summary>
    ''' Pairs one InsID with an untyped Collection of contract IDs; Collection is a reference type,
    ''' so copying this structure shares the same list.
    ''' </summary>
    Public Structure structBackupLinkCustomerEquipmentCard
        Dim InsID As Integer
        Dim colContractID As Collection
    End Structure
    ''' <summary>
    ''' ContractLines is likewise an untyped Collection, so items come back as Object and must be
    ''' cast by the reader.
    ''' </summary>
    Public Structure structBackupLinkServiceContract
        Dim ContractID As Integer
        Dim ContractType As SAPbobsCOM.BoContractTypes
        Dim ContractLines As Collection
    End Structure
    Public Structure structBackupLinkServiceContract_Line
        Dim InternalSerialNum As String
        Dim ManufacturerSerialNum As String
        Dim ItemCode As String
        ''' <summary>
        ''' Dates that are never set stay at DateTime.MinValue, because DateTime is a value type.
        ''' </summary>
        Dim StartDate As DateTime
        Dim TerminationDate As DateTime
        Dim EndDate As DateTime
        ''' <summary>
        ''' Userfields is an untyped Hashtable, so field names and values are stored as Object and
        ''' must be cast when read.
        ''' </summary>
        Dim Userfields As Hashtable
    End Structure
    ''' <summary>
    ''' Form type codes are kept as String constants, so they compare directly with string form type
    ''' values without conversion.
    ''' </summary>
    Public Structure FormStrings
        Const FormFacture = "133"
        Const FormFichePartenaire = "134"
        Const FormBCClient = "139"
        Const FormBLClient = "140"
        Const FormFactureFournisseur = "141"
        Const FormBCFournisseur = "142"
        Const FormBLFournisseur = "143"
        Const FormDevis = "149"
        Const FormArticle = "150"
        Const FormAvoirClient = "179"
        Const FormRetourClient = "180"
        Const FormAvoirFournisseur = "181"
        Const FormRetourFournisseur = "182"
        Const FormDevisAchat = "540000988"
        Const FormAppelClient = "60110"
        Const FormPaiementComptant = "60090"
        Const FormFacturePrePaiementClient = "60091"
        Const FormFacturePrePaiementFournisseur = "60092"
        Const FormContratDeService = "60126"
        Const FormFicheEquipementClient = "60150"
        Const FormTraduction = "60422"
        Const FormDetailLot = "65053"
        Const FormActivite = "651"
        Const FormFactureAcompteClient = "65300"
        Const FormFactureAcompteFournisseur = "65301"
        Const FormDemandeAcompteClient = "65308"
        Const FormDemandeAcompteFournisseur = "65309"
        Const FormSortieDeStock = "720"
        Const FormEntreeDeStock = "721"
        Const FormTransfertDeStock = "940"
        Const FormOrdreProduction = "65211"
        Const FormDemandeAchat = "1470000200"
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance member; EnumNew is the only
        ''' one here, since the constants are shared.
        ''' </summary>
        Dim EnumNew As String
    End Structure

    ''' <summary>
    ''' Menu identifiers are also kept as strings, like the form codes; EnumNew below again only
    ''' meets the Structure rule.
    ''' </summary>
    Public Structure MenuStrings
        Const MenuRoot = "43520"
        Const MenuEquipementClient = "3591"
        Const MenuContratDeService = "3585"
        Const MenuCherche = "1281"
        Const MenuNouveau = "1282"
        Const MenuSuivant = "1288"
        Const MenuPrecedent = "1289"
        Const MenuPremier = "1290"
        Const MenuDernier = "1291"
        Const MenuActualiser = "1304"
        Const MenuImpressionDocumentsVentes = "2058"
        Const MenuDefinition = "43525"
        Const MenuDevis = "2049"
        Const MenuVente = "2048"
        Const MenuAchats = "2304"
        Const MenuProduction = "4352"
        Const MenuFacture = "2053"
        Const MenuAddOn = "43523"
        Const MenuCancel = "1284"     ' => Annuler
        Const MenuClose = "1286"     ' => Fermer
        Const MenuSupprimerLigne = "1293"
        Const MenuAjouterLigne = "1292"
        Const MenuDuppliquerLigne = "1294"
        Const MenuDupliquer = "1287"     ' => Copier vers
        Const MenuSupprimer = "1283"     ' => Supprimer
        Const MenuRestaurerColonne = "1297"     ' => Restaurer la taille par défaut des colonnes
        Const MenuAdapterColonne = "1300"     ' => Adapter à la matrice
        Dim EnumNew As String

    End Structure

    ''' <summary>
    ''' Integer constants for document object types; the purchase block repeats the sales block's
    ''' order shifted by 5, e.g. FactureClient 13 and FactureFournisseur 18, BCClient 17 and
    ''' BCFournisseur 22.
    ''' </summary>
    Public Structure ObjectIDs
        Const FactureClient = 13
        Const AvoirClient = 14
        Const BLClient = 15
        Const RetourClient = 16
        Const BCClient = 17

        Const FactureFournisseur = 18
        Const AvoirFournisseur = 19
        Const BLFournisseur = 20
        Const RetourFournisseur = 21
        Const BCFournisseur = 22

        Const Devis = 23

        Const EntreeStock = 59
        Const SortieStock = 60
        Const TransfertStock = 67
        Dim EnumNew As String
    End Structure
End Class
