' Holds shared state for a SAP Business One program that works with Crystal reports: the UI
' application and forms, and an ADO connection to a parameters database that is opened on first
' use. The email properties read the Config row with Code 1 through that connection. ReportDef
' returns a Crystal definition set for the current run mode. Init copies the shared K and AppName
' into the settings and viewer classes.
Imports LorriNo.SBOTools
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib
Imports IXVINOR_GeneralServiceSettings

Imports IXVINOR_CrystalInterface
Imports IXVINOR_Mail
Imports IXVINOR_CrystalTools
Imports B1CrystalBox_Viewer
Imports B1_CrystalBox_Tools.modMaster
Imports B1_CrystalBox_Tools.clsMail

Partial Public Class B1CrystalBox_Tools


#Region "Constantes"

    Public Const RFCatName = "SYMETIX_B1-CrystalBox"

#End Region

#Region "Variables"


    Public Shared oForms As SAPbouiCOM.Forms
    Public Shared oApp As SAPbouiCOM.Application

    Public Shared ServerName As String = "localhost"

    Private Shared _IsHanaParamsCon As Boolean = False
    Private Shared _AdocnParams As ADODB.Connection = Nothing
    Public Shared LicForReadingCnx As Boolean = False

    Private Shared DICnx As New Dictionary(Of String, SAPbobsCOM.Company)

    Private Shared _GSlogger As IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger = Nothing


    Public Shared ReadOnly Property EmailSupport As String
        Get
            Dim cnx = AdocnParams
            Try
                ' Reads the first column of the first row; any error, including no Code 1 row
                ' making Rows(0) fail, returns an empty string.
                Return QueryToDataTable("SELECT COALESCE(""EmailSupport"", '') FROM ""Config"" WHERE ""Code"" = 1", cnx, "").Rows(0)(0)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property EmailExp As String
        Get
            Dim cnx = AdocnParams
            Dim value = ""
            Try
                ' Errors are ignored here so that the fallback below also covers a failed query.
                value = QueryToDataTable("SELECT COALESCE(""EmailExp"", '') FROM ""Config"" WHERE ""Code"" = 1", cnx, "").Rows(0)(0)
            Catch ex As Exception

            End Try
            ' An empty or NULL EmailExp, or a failed read, falls back to this fixed sender
            ' address.
            If value = "" Then value = "b1-crystalbox@sender.example"
            Return value
        End Get

    End Property


    Public Shared Sub Init()
        clsGeneralSetting.Key = K

        CrystalBox_Viewer.AppName = AppName
        CrystalBox_Viewer.K = K
    End Sub


    Public Shared ReadOnly Property IsHanaParamsCon As Boolean
        Get
            Return _IsHanaParamsCon
        End Get
    End Property

    Public Shared ReadOnly Property AdocnParams As ADODB.Connection
        Get
            ' The first read opens the connection and records whether the ServerType setting,
            ' which defaults to "MSSQL", maps to HANA; later reads reuse the cached connection.
            If _AdocnParams Is Nothing Then
                _AdocnParams = GetAdocnParams(False)
                _IsHanaParamsCon = Str2ServerType(CStr(Objets.GlobalGetSetting(AppName, "Planification", "ServerType", "MSSQL", Nothing))) = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            End If
            Return _AdocnParams
        End Get
    End Property

    Public Shared ReadOnly Property ReportDef As IXVINOR_CrystalInterface.ICrystalDefinition
        Get
            ' Tools.getCrystalTools is called on every read, and an exception is thrown when it
            ' returns Nothing.
            Dim rtn = Tools.getCrystalTools(AppName)
            If rtn Is Nothing Then Throw New Exception("Aucun runtime crystal report installé. Contacter votre intégrateur SAP Business One")
            ' SilentMode is True only when RunMode equals Silent.
            rtn.SilentMode = RunMode = CrystalBox_Viewer.enRunMode.Silent
            Return rtn
        End Get
    End Property

#End Region

End Class
