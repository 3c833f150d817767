Imports Microsoft.Win32

Partial Public Class SBOTools

#Region "VB SBOTools Native GLOBALS"

    Public Shared WithEvents SBOapp As SAPbouiCOM.Application

    ''' <summary>
    ''' Connexion à SBO (ou B1H)
    ''' </summary>
    ''' <remarks>La changer de source entraine de nommage des champs utilisateurs et définis, exemple : u_ classiique pour la version SBO "normal" ou _ pour la version Business One Hana (cloud ou on premise)</remarks>
    Public Shared Property SBOcomp As SAPbobsCOM.Company
        Get
            Return _SboComp
        End Get
        Set(value As SAPbobsCOM.Company)
            If value IsNot Nothing Then
                _SboComp = value
                IsB1HVersion = _SboComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            End If
        End Set
    End Property

    Private Shared _SboComp As SAPbobsCOM.Company
    Public Shared IsB1HVersion As Boolean = False

    ''' <summary>
    ''' Connexion à SBO alternative (on cherche à éviter au maximum son utilisation) / Instance de connexion IXVINOR
    ''' </summary>
    Private Shared _SBOcomp_Alt As SAPbobsCOM.Company
    Public Shared ReadOnly Property SBOcomp_Alt As SAPbobsCOM.Company
        Get
            If _SBOcomp_Alt Is Nothing Then
                ConnectSboAlt("")
            End If
            Return _SBOcomp_Alt
        End Get
    End Property

    Public Shared SBOforms As SAPbouiCOM.Forms
    Public Shared ReadOnly Property SboActiveForm As SAPbouiCOM.Form
        Get
            Try
                Return SBOforms.ActiveForm()
            Catch ex As Exception
                Try
                    Return SBOforms.Item(0)
                Catch ex2 As Exception
                    Return Nothing
                End Try
            End Try
        End Get
    End Property

#End Region

#Region "CONSTANTES"

    Private Const _K As String = "YOUR_ENCRYPTION_KEY"

#End Region

#Region "GLOBALS"

    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String
    Public Shared LogFile As String = Environment.GetEnvironmentVariable("temp") & _
                Chr(92) & IXVINOR_ClassLib.Objets.CleanNomChamp(My.Application.Info.ProductName) & ".log"
    Public Shared LogAutoType As EnumLogType = EnumLogType.LogError
    Public Shared LogInDB As Boolean = False
    Public Shared LogInFile As Boolean = True
    Public Shared LogLevel As Integer = 2


    Public Shared colBackupLinkServiceContract As New Collection
    Private Shared SAVcolBackupLinkServiceContract As New Collection
    Public Shared InTransaction As Boolean
    Public Shared oItemGroupsDeLink As Integer = Nothing

    Public Shared colBackupLinkCustomerEquipmentCard As New Collection
    Private Shared SAVcolBackupLinkCustomerEquipmentCard As New Collection


    Public Shared logs As New Collection


    Public Shared TablesDocsAchatsEntetes() As String = {"OPCH", "ORPC", "OPDN", "ORPD", "OPOR"}
    Public Shared TablesDocsVentesEntetes() As String = {"OINV", "ORIN", "ODLN", "ORDN", "ORDR", "OQUT"}


    Public Shared Recherche2SQL_DefaultAutoStartWith As Boolean = True
    Public Shared Recherche2SQL_DefaultAutoStrClean As Boolean = True

#End Region
    Public Shared SQLSaveMode As enSQLSaveMode = enSQLSaveMode.Auto  'la valeur par défaut est AUTO

End Class
