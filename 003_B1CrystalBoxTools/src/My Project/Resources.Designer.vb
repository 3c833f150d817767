Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the library's resources (My Project\Resources.resx): the SQL
    ''' scripts of the history function, one per database engine.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("B1_CrystalBox_Tools.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>Table function returning the Logs rows of an export (HANA)</summary>
        Friend ReadOnly Property SYMETIX_B1CB_fnGetHistory_HANA() As String
            Get
                Return ResourceManager.GetString("SYMETIX_B1CB_fnGetHistory_HANA")
            End Get
        End Property

        ''' <summary>Table function returning the Logs rows of an export (SQL Server)</summary>
        Friend ReadOnly Property SYMETIX_B1CB_fnGetHistory_MSSQL() As String
            Get
                Return ResourceManager.GetString("SYMETIX_B1CB_fnGetHistory_MSSQL")
            End Get
        End Property
    End Module
End Namespace
