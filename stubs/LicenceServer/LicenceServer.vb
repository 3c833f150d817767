' Stands in for the vendor's licence server that LorriNo.LicenseLib calls at its BaseURL: a plain
' HTTP listener on this machine that refuses everything, as the server does for a licence number it
' does not know and a request it does not accept.
'   GET <prefix>data/<numéro de licence>  -> 404 Not Found (LicenseLib : "Numéro de licence invalide")
'   GET <prefix>reqlic.php?e=..&a=..      -> 200 with a text other than "Ok" (demande non acceptée)
' Usage : mono LicenceServer.exe [prefix], prefix "http://127.0.0.1:8089/" when not given. A run
' points the LorriNo setting HKLM\SOFTWARE\LorriNo\LicenseLib\BaseURL at the same prefix.
Imports System.Net
Imports System.Text

Public Module Server

    Public Sub Main(ByVal args As String())
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(If(args.Length > 0, args(0), "http://127.0.0.1:8089/"))
        oListener.Start()
        Console.WriteLine("Serveur de licences (refus) à l'écoute sur " & String.Join(", ", oListener.Prefixes))
        Do
            Answer(oListener.GetContext())
        Loop
    End Sub

    Private Sub Answer(ByVal pContext As HttpListenerContext)
        Dim sText As String
        If pContext.Request.Url.AbsolutePath.EndsWith("/reqlic.php") Then
            pContext.Response.StatusCode = 200
            sText = "Demande refusée"
        Else
            pContext.Response.StatusCode = 404
            sText = "Licence inconnue"
        End If
        Console.WriteLine(pContext.Request.HttpMethod & " " & pContext.Request.RawUrl & " -> " & pContext.Response.StatusCode.ToString & " " & sText)
        Dim aBytes As Byte() = Encoding.UTF8.GetBytes(sText)
        pContext.Response.ContentType = "text/plain; charset=utf-8"
        pContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
        pContext.Response.Close()
    End Sub

End Module
