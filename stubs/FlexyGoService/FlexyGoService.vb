' Stand-in for the installer's Windows service, which the real product ships as a NuGet package.
' "/i" registers it as a service under its own file name, where Windows keeps services
' (HKLM\SYSTEM\CurrentControlSet\Services\<name>, ImagePath quoted). The installer loads this
' executable and asks InstallerService to install or uninstall; instead of IIS and SQL Server work,
' an install writes every value it received into a file in the physical path.
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

Module Program

    Sub Main(args As String())
        If args.Contains("/i") Then
            Dim exePath As String = Assembly.GetExecutingAssembly().Location
            Using serviceKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\" & Path.GetFileNameWithoutExtension(exePath))
                serviceKey.SetValue("ImagePath", """" & exePath & """")
            End Using
        End If
    End Sub

End Module

''' <summary>The state of an install or uninstall, as waitForInstall asks for it.</summary>
Public Class InstallState
    Public Finished As Boolean
    Public CurrentStep As String
    Public ErrorMessage As String
End Class

Public Class InstallerService

    ''' <summary>The file an install writes into the physical path.</summary>
    Public Const InstalledFile As String = "flexygo-install.xml"

    Private Shared ReadOnly states As New Dictionary(Of String, InstallState)

    Public Sub InstallApplication(projectName As String, site As String, physicalPath As String, virtualPath As String, applicationName As String, packageURL As String, version As String, confDBName As String, additionalData As String, prerelease As Boolean, coreOnly As Boolean)
        Run(site, physicalPath, Sub(state)
                                    state.CurrentStep = "Creating " & physicalPath
                                    Directory.CreateDirectory(physicalPath)
                                    state.CurrentStep = "Installing " & applicationName & " " & version
                                    Dim received = <install projectName=<%= projectName %> site=<%= site %> physicalPath=<%= physicalPath %> virtualPath=<%= virtualPath %>
                                                       applicationName=<%= applicationName %> packageURL=<%= packageURL %> version=<%= version %> confDBName=<%= confDBName %>
                                                       additionalData=<%= additionalData %> prerelease=<%= prerelease %> coreOnly=<%= coreOnly %>/>
                                    received.Save(Path.Combine(physicalPath, InstalledFile))
                                End Sub)
    End Sub

    ''' <summary>Removes the file an install wrote, and the physical path when that leaves it empty.</summary>
    Public Sub UninstallApplication(projectName As String, site As String, physicalPath As String, virtualPath As String, applicationName As String, options As String)
        Run(site, physicalPath, Sub(state)
                                    state.CurrentStep = "Removing " & physicalPath
                                    File.Delete(Path.Combine(physicalPath, InstalledFile))
                                    If Not Directory.EnumerateFileSystemEntries(physicalPath).Any() Then Directory.Delete(physicalPath)
                                End Sub)
    End Sub

    Public Function GetInstallState(site As String, physicalPath As String) As InstallState
        SyncLock states
            Return states(site & "|" & physicalPath)
        End SyncLock
    End Function

    ''' <summary>Does the work on a thread of its own; what it throws becomes the error text.</summary>
    Private Sub Run(site As String, physicalPath As String, work As Action(Of InstallState))
        Dim state As New InstallState With {.CurrentStep = "Starting"}
        SyncLock states
            states(site & "|" & physicalPath) = state
        End SyncLock
        Dim worker As New Thread(Sub()
                                     Try
                                         work(state)
                                     Catch ex As Exception
                                         state.ErrorMessage = ex.Message
                                     End Try
                                     state.Finished = True
                                 End Sub)
        worker.Start()
    End Sub

End Class
