Partial Public Class SBOTools

    ''' <summary>
    ''' Types de traces passés à AddLog(message, niveau) : la valeur est le niveau de la trace, comparé
    ''' à LogLevel. Une erreur SBO est de niveau 0, toujours écrite.
    ''' </summary>
    Public Enum sboLogType
        lt_SboError = 0
    End Enum

End Class
