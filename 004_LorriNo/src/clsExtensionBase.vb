''' <summary>
''' Abstract base for add-on extensions that holds the UI application, its forms, the DI company and
''' an ADO connection, and copies them into the shared SBOTools members when init is called. Derived
''' classes rely on that state, so init must run before anything that uses it. Returning Nothing
''' from InitializeLifetimeService keeps the instance alive with no remoting lease, while init
''' renews the company object's lease for SboComp_LifeTime. Derived classes must implement
''' LoadFilter and may override CheckInstall, which by default reports success.
''' </summary>
Public MustInherit Class clsExtensionBase
    Inherits MarshalByRefObject
    '********************************
    Protected _AppName As String = ""
    Public DefaultDirectory As String
    ''' <summary>
    ''' Thirty days, used in init to extend the remoting lease of the company object.
    ''' </summary>
    Protected SboComp_LifeTime As New TimeSpan(30, 0, 0, 0)
    Public LastErrorCode As Integer = 0
    Public LastErrorDesc As String = ""
    Public LasrErrorSource As String = ""
    Protected sboforms As SAPbouiCOM.Forms
    Protected sbocomp As SAPbobsCOM.Company
    Protected adocnSBO As ADODB.Connection
    '********************************
    Public Overrides Function InitializeLifetimeService() As Object
        ' Nothing means an infinite lease, so a proxy to this object held from another AppDomain
        ' never expires while idle.
        Return Nothing
    End Function

    Public WriteOnly Property AppName As String
        Set(value As String)
            _AppName = value
        End Set
    End Property
    Protected Function FilePath(ByVal pfileName As String) As String
        ' A per-user copy under ApplicationData\ZalteRen\<cleaned AppName> takes precedence.
        ' Otherwise DefaultDirectory is used, without checking that the file exists.
        Dim folderpath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ZalteRen"

        Dim dossierApp As String = folderpath & "\" & IXVINOR_ClassLib.Objets.CleanNomChamp(_AppName)
        If IO.File.Exists(dossierApp & "\" & pfileName) Then
            Return dossierApp & "\" & pfileName
        Else
            Return DefaultDirectory & "\" & pfileName
        End If
    End Function
    Sub init(ByVal pSboapp As SAPbouiCOM.Application, ByRef pSbocomp As SAPbobsCOM.Company)
        sboapp = pSboapp
        sboforms = sboapp.Forms
        sbocomp = pSbocomp
        SBOTools.SBOapp = sboapp
        SBOTools.SBOforms = sboforms
        SBOTools.SBOcomp = sbocomp
        ' The company object must be a MarshalByRefObject for this cast; its lease is renewed so
        ' the DI connection survives long idle periods.
        CType(CType(sbocomp, MarshalByRefObject).GetLifetimeService, System.Runtime.Remoting.Lifetime.ILease).Renew(SboComp_LifeTime)
        adocnSBO = SBOTools.GetADOcnx
    End Sub
    Protected WithEvents sboapp As SAPbouiCOM.Application
    Public MustOverride Function LoadFilter() As Boolean
    Public Overridable Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Return True
    End Function
End Class
