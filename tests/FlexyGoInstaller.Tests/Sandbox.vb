Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A registry, an application-data folder and a feed of their own, set up with the scripts in
''' stubs/ as the README does; the installer runs in it as a process under Mono.
''' </summary>
Public Class Sandbox
    Implements IDisposable

    ''' <summary>
    ''' Found by climbing from the folder the test binaries run in until a folder with a stubs
    ''' subfolder appears; the bash scripts are taken from there.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' The GUID in N format (32 hex digits, no dashes) gives each sandbox its own folder under the
    ''' temp path, so one run's registry, feed and installed files never meet another's; Dispose
    ''' removes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "flexygo-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Registry As String = Path.Combine(Root, "registry")
    Public ReadOnly Feed As String = Path.Combine(Root, "feed")

    ''' <summary>The feed holds the service stand-in as TestService and TestApp at 1.0.0, 1.9.3, 1.10.0 and 2.0.0-beta.</summary>
    Public Sub New()
        ' The registry folder must exist before iis-registry.sh fills it, and StartInfo hands this
        ' same path to every process as MONO_REGISTRY_PATH.
        Directory.CreateDirectory(Registry)
        Run("bash", Path.Combine(RepoRoot, "stubs", "iis-registry.sh"))
        Run("bash", Path.Combine(RepoRoot, "stubs", "make-feed.sh"), Feed, "TestService", "TestApp", "1.0.0", "1.9.3", "1.10.0", "2.0.0-beta")
    End Sub

    ''' <summary>
    ''' Runs the installer built next to the test assembly under mono; because the file name is
    ''' mono, Run does not demand a zero exit code, so callers check ExitCode themselves.
    ''' </summary>
    Public Function RunInstaller(ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Return Run("mono", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FlexyGoInstaller.exe")}.Concat(args).ToArray())
    End Function

    ''' <summary>Starts the SQL Server stand-in on a free loopback port, once it listens.</summary>
    Public Function StartSqlServer(ByRef port As Integer) As Process
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the server process can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server As Process = Process.Start(StartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), port.ToString()))
        ' Reading the first output line blocks until the server reports it is listening, so
        ' callers connect only once it is ready; the caller owns the returned process.
        Assert.StartsWith("Listening", server.StandardOutput.ReadLine())
        Return server
    End Function

    Public Function Run(fileName As String, ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Using started As Process = Process.Start(StartInfo(fileName, args))
            ' Standard output is read asynchronously while standard error is read to its end, so a
            ' child that fills one pipe cannot block while the other is being drained.
            Dim output As Task(Of String) = started.StandardOutput.ReadToEndAsync()
            Dim errors As String = started.StandardError.ReadToEnd()
            ' Each process gets 180000 ms, three minutes, to end.
            Assert.True(started.WaitForExit(180000), fileName & " did not end")
            ' Helper commands such as the bash scripts must exit with 0, and their standard error
            ' becomes the failure message; mono runs return any exit code.
            Assert.True(fileName = "mono" OrElse started.ExitCode = 0, errors)
            Return (started.ExitCode, output.Result)
        End Using
    End Function

    Private Function StartInfo(fileName As String, ParamArray args As String()) As ProcessStartInfo
        ' Each argument is wrapped in double quotes so values with spaces stay whole; for example,
        ' /site:Test Site reaches the process as a single argument.
        Dim start As New ProcessStartInfo(fileName, String.Join(" ", args.Select(Function(arg) """" & arg & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        ' For mono, all turns on path mapping that ignores case and separator differences.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Pointing XDG_CONFIG_HOME at Root keeps application data inside the sandbox, so Dispose
        ' removes it too.
        start.EnvironmentVariables("XDG_CONFIG_HOME") = Root
        Return start
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function FindRepoRoot(folder As String) As String
        ' The trailing separator is trimmed first, because GetDirectoryName of a path ending in a
        ' separator returns that same folder, and the loop would never climb.
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function

End Class
