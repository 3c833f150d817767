''' <summary>
''' Mise en forme des emails envoyés par les exports
''' </summary>
Public Class clsMail

    ''' <summary>
    ''' Texte brut vers HTML : les caractères réservés (&lt; &gt; &amp; ") sont encodés pour
    ''' s'afficher tels quels et chaque retour à la ligne devient &lt;br /&gt;.
    ''' </summary>
    Public Shared Function TextToHTML(ByVal pText As String) As String
        Dim sHtml As String = System.Web.HttpUtility.HtmlEncode(pText)
        Return sHtml.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br />" & vbCrLf)
    End Function

End Class
