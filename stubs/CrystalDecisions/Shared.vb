' Stand-in of CrystalDecisions.Shared (Crystal Reports runtime): the enumerations, parameter fields and
' connection information that the report engine stand-in (ReportDocument.vb) works with.
Namespace [Shared]

    ''' <summary>
    ''' The library's ExportFormatType has further members, such as NoFormat and CrystalReport; only
    ''' these eight are declared in this stub.
    ''' </summary>
    Public Enum ExportFormatType
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        HTML32 = 6
        HTML40 = 7
        CharacterSeparatedValues = 10
        ExcelWorkbook = 15
    End Enum

    ''' <summary>
    ''' The library also defines other kinds, such as currency, boolean and time parameters, which
    ''' this stub leaves out.
    ''' </summary>
    Public Enum ParameterValueKind
        NumberParameter = 0
        DateParameter = 3
        StringParameter = 4
        DateTimeParameter = 5
    End Enum

    Public Enum OpenReportMethod
        OpenReportByTempCopy = 1
    End Enum

    ''' <summary>Values given to a parameter field (one discrete value here)</summary>
    Public Class ParameterValues
        Inherits List(Of Object)
        Public Property IsNoValue As Boolean
    End Class

    Public Class ParameterField
        Public Property Name As String
        ''' <summary>"" for a parameter of the main report, else the subreport's name</summary>
        Public Property ReportName As String
        Public Property ParameterValueType As ParameterValueKind
        Public Property IsOptionalPrompt As Boolean
        Public Property HasCurrentValue As Boolean
        Public ReadOnly Property CurrentValues As New ParameterValues
    End Class

    ''' <summary>Parameter fields of a report and of its subreports</summary>
    Public Class ParameterFields
        Inherits List(Of ParameterField)

        Default Public Overloads ReadOnly Property Item(name As String) As ParameterField
            Get
                Dim field = Find(Function(f) f.Name = name)
                If field Is Nothing Then Throw New Exception("Invalid parameter field name: " & name)
                Return field
            End Get
        End Property
    End Class

    ''' <summary>Logon properties of a connection ("Connection String"...)</summary>
    Public Class NameValuePairs2
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub [Set](name As String, value As Object)
            Me(name) = value
        End Sub
    End Class

    Public Interface IConnectionInfo
        Property ServerName As String
        Property DatabaseName As String
        Property UserID As String
        Property Password As String
        Property IntegratedSecurity As Boolean
        ReadOnly Property LogonProperties As NameValuePairs2
        Sub SetConnection(server As String, database As String, integratedSecurity As Boolean)
        Sub SetConnection(server As String, database As String, user As String, password As String)
    End Interface

    Public Class ConnectionInfo
        Implements IConnectionInfo

        Public Property ServerName As String = "" Implements IConnectionInfo.ServerName
        Public Property DatabaseName As String = "" Implements IConnectionInfo.DatabaseName
        Public Property UserID As String = "" Implements IConnectionInfo.UserID
        Public Property Password As String = "" Implements IConnectionInfo.Password
        Public Property IntegratedSecurity As Boolean Implements IConnectionInfo.IntegratedSecurity
        Public ReadOnly Property LogonProperties As New NameValuePairs2 Implements IConnectionInfo.LogonProperties

        Public Sub SetConnection(server As String, database As String, integratedSecurity As Boolean) Implements IConnectionInfo.SetConnection
            ServerName = server
            DatabaseName = database
            Me.IntegratedSecurity = integratedSecurity
        End Sub

        Public Sub SetConnection(server As String, database As String, user As String, password As String) Implements IConnectionInfo.SetConnection
            ServerName = server
            DatabaseName = database
            UserID = user
            Me.Password = password
        End Sub
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As ConnectionInfo
    End Class

End Namespace
