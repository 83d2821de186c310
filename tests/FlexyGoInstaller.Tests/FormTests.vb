''' <summary>Drives frmMain, and UnatendedInstall, in this process, set up as Main sets them up; needs a display (Xvfb).</summary>
Public Class FormTests
    Implements IClassFixture(Of Sandbox)

    Private ReadOnly sandbox As Sandbox
    Private ReadOnly web As String

    Public Sub New(sandbox As Sandbox)
        Me.sandbox = sandbox
        web = Path.Combine(sandbox.Root, "form-web")
        ' This process's registry and application data are the sandbox's too.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", sandbox.Registry)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sandbox.Root)
    End Sub

    ''' <summary>
    ''' Show raises Load, which copies the fields into the text boxes. The service path and the
    ''' checkbox have no matching field, so they are set after Show. PerformClick runs the whole
    ''' install synchronously, so the label holds the final outcome.
    ''' </summary>
    Private Function Install(application As String, createDataDB As Boolean, dataDBHost As String) As String
        Using form As New frmMain With {
            .ServiceName = "TestService", .ApplicationName = application, .srvPackageURL = sandbox.Feed, .appPackageURL = sandbox.Feed,
            .pProjectName = "Demo", .adminPassword = "pw", .dataDB = "Data]Base", .dataDBuser = "sa", .dataDBpassword = "sapw", .dataDBHost = dataDBHost,
            .PhisicalPath = web}
            form.Show()
            form.txtServicePath.Text = Path.Combine(sandbox.Root, "form-service")
            form.chkDBCreate.Checked = createDataDB
            form.btnInstall.PerformClick()
            Return form.lblStatus.Text
        End Using
    End Function

    <Fact>
    Public Sub Install_CreatesTheDataDatabaseThenInstalls()
        Dim port As Integer
        Using server As Process = sandbox.StartSqlServer(port)
            ' "host,port" is how SqlClient is given a port, here the one the fixture's server
            ' listens on.
            Assert.Equal("Installation successful", Install("TestApp", True, "127.0.0.1," & port))
            server.Kill()
            Dim received As String = server.StandardOutput.ReadToEnd()
            ' These checks prove that the name arrived as a parameter and was not spliced into the
            ' statement text.
            Assert.Contains("N'CREATE DATABASE ' + QUOTENAME(@name)", received)
            Assert.Contains("Parameter @name: Data]Base", received)
        End Using
        ' The service writes everything it received into flexygo-install.xml in the physical path,
        ' so this attribute is the version the form chose.
        Assert.Equal("1.10.0", XElement.Load(Path.Combine(web, "flexygo-install.xml")).@version)
    End Sub

    <Fact>
    Public Sub Install_WhenTheDataDatabaseCannotBeCreated_InstallsNothing()
        ' Nothing listens on port 1, so the connection fails. The physical path was never created,
        ' which shows the install stopped at the database step.
        Assert.StartsWith("Installation error: ", Install("TestApp", True, "127.0.0.1,1"))
        Assert.False(Directory.Exists(web))
    End Sub

    <Fact>
    Public Sub Install_OfAnApplicationTheFeedLacks_ShowsTheError()
        ' The database step is skipped, so an empty host is never used. The message must match the
        ' form's text exactly.
        Assert.Equal("Installation error: Package NoSuchApp not found on repository " & sandbox.Feed, Install("NoSuchApp", False, ""))
    End Sub

    <Fact>
    Public Sub UnatendedInstall_TakesTheServiceFromTheServiceFeed()
        ' Only the config sets the two feeds apart (/r sets both), so this calls UnatendedInstall as Main does.
        Dim serviceFeed As String = Path.Combine(sandbox.Root, "service-feed")
        sandbox.Run("bash", Path.Combine(Sandbox.RepoRoot, "stubs", "make-feed.sh"), serviceFeed, "OwnFeedService", "TestApp")
        Dim standardOutput As TextWriter = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Main.UnatendedInstall("OwnFeedService", "Demo", "Default Web Site", Path.Combine(sandbox.Root, "unattended-web"), "", "TestApp", sandbox.Feed, serviceFeed, "", "", "pw", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "25", "", False, Path.Combine(sandbox.Root, "own-feed-service"))
        Console.SetOut(standardOutput)
        Assert.Contains("Installation successful", output.ToString())
    End Sub

End Class
