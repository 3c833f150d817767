' Stands in for ADO's Command object: a statement whose values are positional ? parameters
' (Parameters.Append(CreateParameter(...)), then Execute), run on PostgreSQL like Recordset.Open.
Public Enum DataTypeEnum
    adInteger = 3
    adVarWChar = 202
    adLongVarWChar = 203
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Class Command
    Public Property ActiveConnection As Connection
    Public Property CommandText As String = ""
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adVarWChar,
                                    Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput,
                                    Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
        ' Only Value is kept; Name, Type, Direction and Size are ignored in this stub, unlike ADO,
        ' which sets them on the new Parameter.
        Return New Parameter With {.Value = Value}
    End Function

    Public Function Execute() As Recordset
        ' Each ? outside a quoted text becomes the next parameter.
        Dim sql As New Text.StringBuilder, quoted As Boolean = False, n As Integer = 0
        For Each c As Char In HanaOnPostgres.FixStatement(CommandText)
            If c = "'"c Then quoted = Not quoted
            If c = "?"c AndAlso Not quoted Then
                sql.Append("@p" & n)
                n += 1
            Else
                sql.Append(c)
            End If
        Next
        Execute = New Recordset
        SyncLock ActiveConnection
            Execute.Read(sql.ToString, ActiveConnection.Cn, Parameters)
        End SyncLock
    End Function
End Class

Public Class Parameters
    Inherits List(Of Parameter)

    Public Sub Append(Item As Parameter)
        Add(Item)
    End Sub
End Class

Public Class Parameter
    Public Property Value As Object
End Class
