Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports IXVINOR_GeneralServiceSettings

Public Class ServiceLibsTests

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. The listener is stopped at once, so nothing
        ' listens there and a connection is refused.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub MailToRefusedServerGivesFalseAndError()
        Dim oMail As New IXVINOR_Mail.MailTools("exp@test.local", "a@test.local", "Test", "Test", "127.0.0.1:" & FreePort(), "", "", False, Nothing, False)
        ' Send reports the refused connection by returning False and filling LastErrorString.
        Assert.False(oMail.Send(True))
        Assert.NotEqual("", oMail.LastErrorString)
    End Sub

    <Fact>
    Public Sub CatalogueKeepsNoPasswordInClear_RefusesAnUnknownName()
        Dim oGS As New clsGeneralSetting
        oGS.DataBases.Add(New clsGeneralSetting.DataBaseSettings With {.name = "SBODEMO", .P_SERVEUR_Pass = "secret"})
        Assert.DoesNotContain("secret", oGS.ToXML())
        ' DBItem throws for a name missing from the catalogue.
        Assert.Throws(Of Exception)(Function() oGS.DBItem("Inconnue"))
    End Sub

    <Fact>
    Public Sub LoggerWritesUpToConfiguredLevel()
        Dim sTag As String = Guid.NewGuid.ToString("N")
        ' At level Verbose, tNORMAL and Error_ entries are written and VeryVerbose is left out.
        Dim oLog = New clsGeneralSetting With {.LogLevel = clsGeneralSetting.Logger.En_LogDetail.Verbose}.getLogger()
        oLog.AddLog(sTag & " tNORMAL", clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
        oLog.AddLog(sTag & " VeryVerbose", clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
        clsGeneralSetting.Logger.AddLog(sTag, " Error_", clsGeneralSetting.Logger.En_LogDetail.Error_)
        ' The log is read from the temp folder under the running program's name with ".log".
        Dim sLog As String = File.ReadAllText(Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) & ".log"))
        Assert.Contains(sTag & " tNORMAL", sLog)
        Assert.Contains(sTag & " Error_", sLog)
        Assert.DoesNotContain(sTag & " VeryVerbose", sLog)
    End Sub

End Class
