Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports IXVINOR_GeneralServiceSettings

Public Class ServiceLibsTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub MailIsReceivedBySmtpServer()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "mailtest_" & Guid.NewGuid.ToString("N"))
        Dim iPort As Integer = FreePort()
        Using p As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & iPort & " -c aiosmtpd.handlers.Mailbox " & sDir) With {.UseShellExecute = False})
            Try
                For i As Integer = 1 To 100
                    Try
                        Using c As New TcpClient("127.0.0.1", iPort)
                        End Using
                        Exit For
                    Catch ex As SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Dim oMail As New IXVINOR_Mail.MailTools("exp@test.local", "a@test.local;b@test.local", "Test B1-CrystalBox", "Ceci est un message de test.", "127.0.0.1:" & iPort, "", "", False, Nothing, False)
                Assert.True(oMail.Send(True), oMail.LastErrorString)
                Dim sMail As String = File.ReadAllText(Directory.GetFiles(Path.Combine(sDir, "new")).Single)
                Assert.Contains("Subject: Test B1-CrystalBox", sMail)
                Assert.Contains("X-RcptTo: a@test.local, b@test.local", sMail)
                Assert.Contains(vbLf & "Ceci est un message de test.", sMail)
            Finally
                p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MailToRefusedServerGivesFalseAndError()
        Dim oMail As New IXVINOR_Mail.MailTools("exp@test.local", "a@test.local", "Test", "Test", "127.0.0.1:" & FreePort(), "", "", False, Nothing, False)
        Assert.False(oMail.Send(True))
        Assert.NotEqual("", oMail.LastErrorString)
    End Sub

    <Fact>
    Public Sub CatalogueXmlRoundTripAndDBItemByName()
        clsGeneralSetting.Key = "cle-test"
        Dim oGS As New clsGeneralSetting
        oGS.DataBases.Add(New clsGeneralSetting.DataBaseSettings With {.name = "Autre"})
        oGS.DataBases.Add(New clsGeneralSetting.DataBaseSettings With {.name = "SBODEMO", .P_SERVEUR_DB = "SBODEMOFR", .P_SERVEUR_Type = "HANADB", .P_SERVEUR_Pass = "secret", .S_SERVEUR_Activated = True})
        Dim sXML As String = oGS.ToXML()
        Assert.DoesNotContain("secret", sXML)
        Dim oRead As clsGeneralSetting = clsGeneralSetting.FromXML(sXML)
        Assert.Equal(2, oRead.DBCount)
        Dim oDB As clsGeneralSetting.DataBaseSettings = oRead.DBItem("SBODEMO")
        Assert.Equal("SBODEMOFR", oDB.P_SERVEUR_DB)
        Assert.Equal("secret", oDB.P_SERVEUR_Pass)
        Assert.True(oDB.S_SERVEUR_Activated)
        Assert.Throws(Of Exception)(Function() oRead.DBItem("Inconnue"))
    End Sub

    <Fact>
    Public Sub LoggerWritesUpToConfiguredLevel()
        Dim sTag As String = Guid.NewGuid.ToString("N")
        Dim oLog = New clsGeneralSetting With {.LogLevel = clsGeneralSetting.Logger.En_LogDetail.Verbose}.getLogger()
        oLog.AddLog(sTag & " tNORMAL", clsGeneralSetting.Logger.En_LogDetail.tNORMAL)
        oLog.AddLog(sTag & " VeryVerbose", clsGeneralSetting.Logger.En_LogDetail.VeryVerbose)
        clsGeneralSetting.Logger.AddLog(sTag, " Error_", clsGeneralSetting.Logger.En_LogDetail.Error_)
        Dim sLog As String = File.ReadAllText(Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) & ".log"))
        Assert.Contains(sTag & " tNORMAL", sLog)
        Assert.Contains(sTag & " Error_", sLog)
        Assert.DoesNotContain(sTag & " VeryVerbose", sLog)
    End Sub

End Class
