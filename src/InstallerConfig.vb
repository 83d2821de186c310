''' <summary>
''' Defaults and branding of the installer, deserialized by Main.ReadConfig from the XML
''' resource "config".
''' </summary>
Public Class InstallerConfig
    Public serviceName As String
    Public appName As String
    Public appNugetURL As String
    Public srvNugetURL As String
    ''' <summary>HTML colour of the form's background.</summary>
    Public backColor As String
    ''' <summary>Name of the resource holding the logo bitmap.</summary>
    Public logo As String
    Public tradeMark As String
    ''' <summary>Whether the form offers to create the data database.</summary>
    Public canCreateDataBBDD As Boolean
End Class
