''' <summary>
''' Contrat d'un moteur de rapports Crystal : les programmes n'appellent le moteur qu'au travers de cette interface
''' (IxriNor.CrystalLibTools l'implémente, IXVINOR_CrystalTools.Tools.getCrystalTools le fournit).
''' </summary>
''' <remarks></remarks>
Public Interface ICrystalDefinition

    ''' <summary>Aucune fenêtre ne doit être ouverte (exécution en service)</summary>
    Property SilentMode As Boolean

    ''' <summary>Version du runtime Crystal Reports utilisé</summary>
    Function RuntimeCrystalReportVersion() As String

    ''' <summary>Chargement d'un fichier RPT</summary>
    Function loadreport(pfileName As String) As ICrystalReport

    ''' <summary>
    ''' Un rapport chargé
    ''' </summary>
    ''' <remarks></remarks>
    Interface ICrystalReport

        Enum en_ParamType
            en_string
            en_int
            en_date
        End Enum

        ''' <summary>Type de connexion à la base de données du rapport</summary>
        Enum en_ModeCnx
            ODBC
            SAPHANA
        End Enum

        ''' <summary>Connexions du rapport à remplacer lors du setLogon</summary>
        ''' <remarks>sld1 : celles qui ne sont pas une chaîne "DRIVER=...", opti1 : celles qui le sont, all : toutes</remarks>
        Enum en_ReplaceConType
            sld1
            opti1
            all
        End Enum

        WriteOnly Property ParamValue(ParamName As String) As Object
        ReadOnly Property IsOptionalParam(ParamName As String) As Boolean
        ReadOnly Property Params As Collection
        ReadOnly Property ParamType(ParamName As String) As en_ParamType
        Property ReplaceConType As en_ReplaceConType

        Sub Preview(Optional pQtCopy As Integer = 1)
        Function PrintTo(pPrinterName As String, Optional pWithconfirmation As Boolean = False, Optional pNbCopy As Integer = 1) As Boolean
        Sub ExportToFile(pExportFileName As String)
        Sub setLogon(Server As String, Db As String, Login As String, pass As String, Optional pMode As en_ModeCnx = en_ModeCnx.ODBC)
        Sub setTrustedLogon(Server As String, Db As String, Optional IntegratedSecurity As Boolean = True)
        Function getRowsCount() As Integer
        Sub Dispose()

    End Interface

End Interface
