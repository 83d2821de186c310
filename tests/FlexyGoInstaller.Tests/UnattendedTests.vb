Imports Microsoft.AspNet.Identity

''' <summary>
''' xUnit creates one Sandbox for every test in this class and disposes it afterwards, so all tests
''' share its registry, feed and folders; they run one at a time because the assembly turns off
''' parallelization.
''' </summary>
Public Class UnattendedTests
    Implements IClassFixture(Of Sandbox)

    Private ReadOnly sandbox As Sandbox
    Private ReadOnly web As String

    Public Sub New(sandbox As Sandbox)
        Me.sandbox = sandbox
        web = Path.Combine(sandbox.Root, "web")
    End Sub

    Private Function Install(physicalPath As String, application As String) As (ExitCode As Integer, Output As String)
        ' The configuration database password holds <, & and ', so the later assertions check that
        ' it survives being written into XML and read back.
        Return sandbox.RunInstaller("/unatended", "/r:" & sandbox.Feed, "/p:" & application, "/s:TestService", "/pn:Demo", "/ap:Adm1n pass", "/site:Test Site",
                                    "/virtualPath:/demo", "/phisicalPath:" & physicalPath, "/servicepath:" & Path.Combine(sandbox.Root, "service"),
                                    "/confDB:Conf", "/confDBu:confuser", "/confDBp:p<&w'x", "/confDBh:confhost", "/dataDB:Data", "/dataDBu:datauser", "/dataDBp:datapw", "/dataDBh:datahost",
                                    "/mailAdmin:admin@test", "/mailHost:smtp.test", "/mailUser:mailer", "/mailPass:mailpw", "/mailPort:587", "/mailSSL:true")
    End Function

    <Fact>
    Public Sub Install_ThenUninstall()
        Dim result = Install(web, "TestApp")
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("Installation successful", result.Output)
        Dim installed = XElement.Load(Path.Combine(web, "flexygo-install.xml"))
        ' Of 1.0.0, 1.9.3, 1.10.0 and 2.0.0-beta, the test expects 1.10.0: numeric comparison
        ' ranks it above 1.9.3 (10 > 9), and the beta prerelease is passed over.
        Assert.Equal("1.10.0", installed.@version)
        ' additionalData holds a whole XML element as an attribute string, so it is parsed a
        ' second time.
        Dim data = XElement.Parse(installed.@additionalData)
        ' The admin password is stored only as an ASP.NET Identity hash, so the test verifies it
        ' against the plain text instead of comparing strings.
        Assert.Equal(PasswordVerificationResult.Success, New PasswordHasher().VerifyHashedPassword(data.@adminPasswordHash, "Adm1n pass"))
        Assert.Equal({"confhost", "confuser", "p<&w'x", "Conf"}, {data.<confDB>.@instance, data.<confDB>.@user, data.<confDB>.@password, data.<confDB>.@name})
        Assert.Equal({"datahost", "datauser", "datapw", "Data"}, {data.<dataDB>.@instance, data.<dataDB>.@user, data.<dataDB>.@password, data.<dataDB>.@name})
        Assert.Equal({"admin@test", "smtp.test", "mailer", "mailpw", "587", "true"}, {data.<mail>.@address, data.<mail>.@server, data.<mail>.@user, data.<mail>.@password, data.<mail>.@port, data.<mail>.@ssl})

        result = sandbox.RunInstaller("/uninstall", "/s:TestService", "/pn:Demo", "/site:Test Site", "/phisicalPath:" & web)
        Assert.Contains("Uninstall successful", result.Output)
        ' A successful uninstall also removes the physical folder.
        Assert.False(Directory.Exists(web))
    End Sub

    <Fact>
    Public Sub Install_OfAnApplicationTheFeedLacks_EndsInError()
        Dim result = Install(web, "NoSuchApp")
        Assert.Equal(255, result.ExitCode)
        Assert.Contains("Installation error", result.Output)
    End Sub

    <Fact>
    Public Sub Install_ThatTheServiceFails_ReportsTheServiceError()
        ' A plain file is placed where a folder is needed, so creating the physical path beneath
        ' it fails inside the service; the output must carry the installer's prefix followed by
        ' the service's own error.
        Dim blocker = Path.Combine(sandbox.Root, "a-file")
        File.WriteAllText(blocker, "")
        Dim result = Install(Path.Combine(blocker, "web"), "TestApp")
        Assert.Equal(255, result.ExitCode)
        Assert.Contains("Installation error: Installation ERROR", result.Output)
    End Sub

    <Fact>
    Public Sub Uninstall_OfAnUnregisteredService_EndsInError()
        ' No service by this name was ever registered in the sandbox registry.
        Dim result = sandbox.RunInstaller("/uninstall", "/s:NoSuchService", "/phisicalPath:" & web)
        Assert.Equal(255, result.ExitCode)
        Assert.Contains("Uninstall error", result.Output)
    End Sub

End Class
