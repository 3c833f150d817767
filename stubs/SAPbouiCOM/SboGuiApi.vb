' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the entry point SboGuiApi and the
' UI Company of the running client. The SAP B1 client cannot run here; this plain client plays it.
'
' Which company the client is logged on to is a plain setting: the environment variables
' SBO_SERVER, SBO_COMPANYDB, SBO_USERNAME, SBO_PASSWORD and SBO_DBSERVERTYPE (a SAPbobsCOM
' BoDataServerTypes name, dst_HANADB when not set), read at start; a test or a run may set the
' Shared fields of SboGuiApi instead before the DI company is first asked for.
' The connection string given to Connect is taken as it is: it is kept, never decoded.

Public Class SboGuiApi
    Inherits UiObject

    Public Shared Server As String = Environment.GetEnvironmentVariable("SBO_SERVER")
    Public Shared CompanyDB As String = Environment.GetEnvironmentVariable("SBO_COMPANYDB")
    Public Shared UserName As String = Environment.GetEnvironmentVariable("SBO_USERNAME")
    Public Shared Password As String = Environment.GetEnvironmentVariable("SBO_PASSWORD")
    Public Shared DbServerType As String = If(Environment.GetEnvironmentVariable("SBO_DBSERVERTYPE"), "dst_HANADB")

    Private _ConnectionString As String = Nothing

    Public Sub Connect(ByVal ConnectionString As String)
        If String.IsNullOrEmpty(ConnectionString) Then Throw New Exception("Connexion - Chaîne de connexion vide")
        _ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' One client runs per process: every connected SboGuiApi returns the same Application.
    ''' </summary>
    Public Function GetApplication(Optional ByVal AppId As Integer = -1) As Application
        If _ConnectionString Is Nothing Then Throw New Exception("Connexion - Appelez Connect avant GetApplication")
        SyncLock GetType(Application)
            If Application.Current Is Nothing Then Application.Current = New Application
        End SyncLock
        Return Application.Current
    End Function
End Class

''' <summary>
''' The company the client is logged on to.
''' </summary>
Public Class Company
    Inherits UiObject

    Private _DICompany As SAPbobsCOM.Company

    Public Property EnableAlerts As Boolean = True

    Public ReadOnly Property UserName As String
        Get
            Return SboGuiApi.UserName
        End Get
    End Property

    ''' <summary>
    ''' The DI company of the session, connected once with the client's logon and shared.
    ''' </summary>
    Public Function GetDICompany() As Object
        SyncLock Me
            If _DICompany Is Nothing Then
                Dim oComp As New SAPbobsCOM.Company
                oComp.Server = SboGuiApi.Server
                oComp.CompanyDB = SboGuiApi.CompanyDB
                oComp.UserName = SboGuiApi.UserName
                oComp.Password = SboGuiApi.Password
                oComp.DbServerType = [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), SboGuiApi.DbServerType)
                If oComp.Connect() <> 0 Then Throw New Exception("Connexion à la société " & SboGuiApi.CompanyDB & " impossible")
                _DICompany = oComp
            End If
            Return _DICompany
        End SyncLock
    End Function

    ''' <summary>
    ''' The installation number of the server the company lives on (CINF).
    ''' </summary>
    Public ReadOnly Property InstallationId As String
        Get
            Dim oRS As SAPbobsCOM.Recordset = CType(GetDICompany(), SAPbobsCOM.Company).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery("SELECT ""InstallNo"" FROM CINF")
            If oRS.EoF Then Return ""
            Return CStr(oRS.Fields.Item(0).Value)
        End Get
    End Property

    ''' <summary>
    ''' The logon context a DI company started with GetContextCookie takes in SetSboLoginContext:
    ''' the client's logon as ';'-separated key=value pairs after the cookie.
    ''' </summary>
    Public Function GetConnectionContext(ByVal sCookie As String) As String
        Return "Cookie=" & sCookie & ";Server=" & SboGuiApi.Server & ";CompanyDB=" & SboGuiApi.CompanyDB & ";UserName=" & SboGuiApi.UserName & ";Password=" & SboGuiApi.Password & ";DbServerType=" & SboGuiApi.DbServerType
    End Function
End Class

''' <summary>
''' UI objects are handed to add-on extensions loaded in their own AppDomain, as COM objects were:
''' they travel by reference and live as long as the client.
''' </summary>
Public MustInherit Class UiObject
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
