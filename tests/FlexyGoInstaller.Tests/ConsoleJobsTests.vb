''' <summary>
''' Runs the installer through the shared Sandbox fixture with command-line switches and checks only
''' its exit code and console output: "/?" lists the valid parameters, "/boss" prints its picture
''' instead of the usage, and one unknown switch among otherwise valid unattended ones prints the
''' usage and stops before any version search starts.
''' </summary>
Public Class ConsoleJobsTests
    Implements IClassFixture(Of Sandbox)

    Private ReadOnly sandbox As Sandbox

    Public Sub New(sandbox As Sandbox)
        Me.sandbox = sandbox
    End Sub

    <Fact>
    Public Sub Help_PrintsTheParameterList()
        Dim result = sandbox.RunInstaller("/?")
        Assert.Equal(0, result.ExitCode)
        Assert.Contains("Valid parameters:", result.Output)
        Assert.Contains("/unatended 				Install flexygo without UI", result.Output)
    End Sub

    <Fact>
    Public Sub Boss_PrintsThePicture()
        Dim result = sandbox.RunInstaller("/boss")
        Assert.Contains("LOOK_AT_THE_FISH", result.Output)
        Assert.DoesNotContain("Valid parameters:", result.Output)
    End Sub

    <Fact>
    Public Sub UnknownSwitch_PrintsUsageAndInstallsNothing()
        Dim result = sandbox.RunInstaller("/unatended", "/r:" & sandbox.Feed, "/p:TestApp", "/bogus:1")
        Assert.Contains("Invalid command line", result.Output)
        Assert.Contains("/r:""MyRepository""", result.Output)
        Assert.DoesNotContain("Searching last version", result.Output)
    End Sub

End Class
