Imports System.Security.Cryptography
Imports System.Text

Partial Public Class LicenseLib

    ' Clé publique chargée par RSALoadKeys, seule à vérifier les signatures de licence.
    Private Shared RSAProvider As RSACryptoServiceProvider

    ''' <summary>
    ''' Charge la clé publique de vérification : un blob de clé publique CryptoAPI en base64.
    ''' </summary>
    Private Shared Sub RSALoadKeys(ByVal pPublicKeyBlob As String)
        Dim oRSA As New RSACryptoServiceProvider
        oRSA.ImportCspBlob(Convert.FromBase64String(pPublicKeyBlob))
        RSAProvider = oRSA
    End Sub

    ''' <summary>
    ''' Vrai si pSignature (base64) est la signature RSA / SHA1 de pData, pris en ISO-8859-1 comme la
    ''' licence reçue du serveur. Une signature illisible n'est pas valide.
    ''' </summary>
    Private Shared Function RSAVerifySignature(ByVal pData As String, ByVal pSignature As String) As Boolean
        Try
            Return RSAProvider.VerifyData(Encoding.GetEncoding("iso-8859-1").GetBytes(pData), "SHA1", Convert.FromBase64String(pSignature))
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
