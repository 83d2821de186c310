Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Talks to the installer's service: its executable is loaded into this process and its public
''' class is asked to install or uninstall the application and for the state of that work.
''' </summary>
Public Class FlexyGoInstallerUtil

    ''' <summary>
    ''' Creates the instance of the public class of the service executable at servicePath that has
    ''' InstallApplication and UninstallApplication. Throws when there is no such class.
    ''' </summary>
    Public Shared Function getServiceInstance(servicePath As String) As Object
        If Not File.Exists(servicePath) Then Throw New FileNotFoundException("Service executable not found: " & servicePath)
        Dim serviceType As Type = Assembly.LoadFrom(servicePath).GetExportedTypes().FirstOrDefault(Function(t) t.GetMethod("InstallApplication") IsNot Nothing AndAlso t.GetMethod("UninstallApplication") IsNot Nothing)
        If serviceType Is Nothing Then Throw New InvalidOperationException("No installer service found in " & servicePath)
        Return Activator.CreateInstance(serviceType)
    End Function

    ''' <summary>
    ''' The admin password hash and the settings, data, ERP and mail settings as one XML string for
    ''' the service. Attribute values keep any character they hold.
    ''' </summary>
    Public Shared Function getInstallAdditionalData(passwordHash As String,
                                                    confInstance As String, confUser As String, confPassword As String, confDBName As String,
                                                    dataInstance As String, dataUser As String, dataPassword As String, dataDBName As String,
                                                    erpInstance As String, erpUser As String, erpPassword As String, erpDBName As String,
                                                    smtpMail As String, smtpServer As String, smtpPassword As String, smtpPort As String, smtpUser As String, smtpSSL As Boolean) As String
        Return <installData adminPasswordHash=<%= passwordHash %>>
                   <confDB instance=<%= confInstance %> user=<%= confUser %> password=<%= confPassword %> name=<%= confDBName %>/>
                   <dataDB instance=<%= dataInstance %> user=<%= dataUser %> password=<%= dataPassword %> name=<%= dataDBName %>/>
                   <erpDB instance=<%= erpInstance %> user=<%= erpUser %> password=<%= erpPassword %> name=<%= erpDBName %>/>
                   <mail address=<%= smtpMail %> server=<%= smtpServer %> password=<%= smtpPassword %> port=<%= smtpPort %> user=<%= smtpUser %> ssl=<%= smtpSSL %>/>
               </installData>.ToString()
    End Function

    ''' <summary>
    ''' Asks the service instance for the state of its work on site and physicalPath until it ends
    ''' or timeout seconds pass. Returns Nothing or "" on success, else the service's error text or
    ''' a time-out message. With a form, its status line shows the current step meanwhile.
    ''' </summary>
    Public Shared Function waitForInstall(frm As frmMain, instance As Object, servicePath As String, timeout As Integer, site As String, physicalPath As String) As String
        Dim deadline As DateTime = DateTime.Now.AddSeconds(timeout)
        Do
            Dim state = instance.GetInstallState(site, physicalPath)
            If state.Finished Then Return state.ErrorMessage
            If DateTime.Now > deadline Then Return "The service at " & servicePath & " did not finish within " & timeout & " seconds"
            If frm IsNot Nothing Then
                frm.lblStatus.Text = state.CurrentStep
                Application.DoEvents()
            End If
            Thread.Sleep(100)
        Loop
    End Function

End Class
