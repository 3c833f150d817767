Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Textes de l'installation de l'écotaxe (resEcotaxes.resx) : définitions XML de l'UDO, requêtes
    '''  des recherches formatées et scripts SQL HANA / MSSQL.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module resEcotaxes

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorriNo.resEcotaxes", GetType(resEcotaxes).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property XML_UDO_v9_0() As String
            Get
                Return ResourceManager.GetString("XML_UDO_v9_0")
            End Get
        End Property

        Friend ReadOnly Property XML_UDO_v9_1() As String
            Get
                Return ResourceManager.GetString("XML_UDO_v9_1")
            End Get
        End Property

        Friend ReadOnly Property FMS_UDOExpnsCode() As String
            Get
                Return ResourceManager.GetString("FMS_UDOExpnsCode")
            End Get
        End Property

        Friend ReadOnly Property FMS_UDOExpnsName() As String
            Get
                Return ResourceManager.GetString("FMS_UDOExpnsName")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetExpnsCode() As String
            Get
                Return ResourceManager.GetString("FMS_GetExpnsCode")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetUnitPrice() As String
            Get
                Return ResourceManager.GetString("FMS_GetUnitPrice")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetVATCode_HANA() As String
            Get
                Return ResourceManager.GetString("FMS_GetVATCode_HANA")
            End Get
        End Property

        Friend ReadOnly Property FMS_GetVATCode_MSSQL() As String
            Get
                Return ResourceManager.GetString("FMS_GetVATCode_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property FMS_CardIsExclusion() As String
            Get
                Return ResourceManager.GetString("FMS_CardIsExclusion")
            End Get
        End Property

        Friend ReadOnly Property FMS_CountryList() As String
            Get
                Return ResourceManager.GetString("FMS_CountryList")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_Weight_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_Weight_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_Weight_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_Weight_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_CapStockage_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_CapStockage_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_CapStockage_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_CapStockage_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetExpnsCode_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetExpnsCode_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetExpnsCode_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetExpnsCode_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetExpnsCode_Val_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetExpnsCode_Val_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetExpnsCode_Val_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetExpnsCode_Val_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_Val_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_Val_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnGetUnitPrice_Val_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnGetUnitPrice_Val_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_spCheckDocument_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_spCheckDocument_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_spCheckDocument_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_spCheckDocument_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_spCheckItem_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_spCheckItem_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_spCheckItem_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_spCheckItem_MSSQL")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnDeclaration_HANA() As String
            Get
                Return ResourceManager.GetString("SQL_fnDeclaration_HANA")
            End Get
        End Property

        Friend ReadOnly Property SQL_fnDeclaration_MSSQL() As String
            Get
                Return ResourceManager.GetString("SQL_fnDeclaration_MSSQL")
            End Get
        End Property
    End Module
End Namespace
