' Stand-in for the Windows service manager and WMI, which throw NotImplementedException under Mono:
' only the members the installer calls. Services are kept where Windows keeps them, under
' HKLM\SYSTEM\CurrentControlSet\Services\<name> with their command line in ImagePath, in Mono's
' emulated registry. The installer builds against this file where the OS is not Windows.
Imports Microsoft.Win32

Namespace Global.System.Management

    ''' <summary>Answers "SELECT * FROM Win32_Service" with the registered services.</summary>
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Public Sub New(queryString As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim services As New ManagementObjectCollection
            Using servicesKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services")
                If servicesKey Is Nothing Then Return services
                For Each name As String In servicesKey.GetSubKeyNames()
                    Using serviceKey As RegistryKey = servicesKey.OpenSubKey(name)
                        services.Add(New ManagementObject(New Dictionary(Of String, Object) From {{"Name", name}, {"PathName", serviceKey.GetValue("ImagePath")}}))
                    End Using
                Next
            End Using
            Return services
        End Function

    End Class

    ''' <summary>The services that Get found; Dispose has nothing to release here.</summary>
    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObject
        Inherits ComponentModel.Component

        Private ReadOnly properties As Dictionary(Of String, Object)

        Public Sub New(properties As Dictionary(Of String, Object))
            Me.properties = properties
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property

    End Class

End Namespace

Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    ''' <summary>
    ''' A registered service's state is the value "Status" of its key, Stopped until Start sets it
    ''' to Running; no process is started.
    ''' </summary>
    Public Class ServiceController

        Public Property ServiceName As String

        ''' <summary>Throws InvalidOperationException when no service of that name is registered.</summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Using serviceKey As RegistryKey = OpenServiceKey(False)
                    Return CType(serviceKey.GetValue("Status", ServiceControllerStatus.Stopped), ServiceControllerStatus)
                End Using
            End Get
        End Property

        Public Sub Start()
            Using serviceKey As RegistryKey = OpenServiceKey(True)
                serviceKey.SetValue("Status", CInt(ServiceControllerStatus.Running))
            End Using
        End Sub

        Public Sub Refresh()
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim deadline As DateTime = DateTime.Now.Add(timeout)
            Do While Status <> desiredStatus
                If DateTime.Now > deadline Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub

        Private Function OpenServiceKey(writable As Boolean) As RegistryKey
            Dim serviceKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName, writable)
            If serviceKey Is Nothing Then Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
            Return serviceKey
        End Function

    End Class

End Namespace
