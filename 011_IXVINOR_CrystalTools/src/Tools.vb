Imports IXVINOR_CrystalInterface

''' <summary>
''' Accès au moteur de rapports Crystal installé
''' </summary>
''' <remarks></remarks>
Public Class Tools

    ''' <summary>
    ''' Moteur de rapports Crystal initialisé pour l'application
    ''' </summary>
    ''' <param name="pAppName"></param>
    ''' <returns>Nothing si le runtime Crystal Reports ne peut pas être chargé (la cause est dans IxriNor.CrystalLibTools.LogInit)</returns>
    ''' <remarks></remarks>
    Public Shared Function getCrystalTools(pAppName As String) As ICrystalDefinition
        Return IxriNor.CrystalLibTools.init(pAppName)
    End Function

End Class
