''' <summary>
''' Paire code / valeur, par exemple pour une liste ; ToString rend le code ou la valeur selon
''' pTypeString.
''' </summary>
Public Class Duplet
    Public Enum enTypeString
        Code
        Value
    End Enum

    Public Code As String
    Public Value As String
    Public TypeString As enTypeString

    Public Sub New(ByVal pCode As String, ByVal pValue As String, ByVal pTypeString As enTypeString)
        Code = pCode
        Value = pValue
        TypeString = pTypeString
    End Sub

    Public Overrides Function ToString() As String
        Return IIf(TypeString = enTypeString.Code, Code, Value)
    End Function
End Class
