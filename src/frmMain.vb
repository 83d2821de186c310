Imports System.Data.SqlClient
Imports System.Management
Imports System.Threading
Imports Microsoft.AspNet.Identity
Imports NuGet.Common
Imports NuGet.Configuration
Imports NuGet.Protocol
Imports NuGet.Protocol.Core.Types
Imports NuGet.Versioning

''' <summary>
''' The installer's form. Main sets the values below before it is shown, and the form's fields show
''' them; Install then does the steps of the unattended install with what the fields hold.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Main sets these fields before Show, and Load copies them into the text boxes. Install reads
    ''' only the text boxes, so changing a field after the form has loaded changes nothing.
    ''' </summary>
    Public ServiceName, ApplicationName, srvPackageURL, appPackageURL, pProjectName, adminPassword As String
    Public confDB, confDBuser, confDBpassword, confDBHost As String
    Public dataDB, dataDBuser, dataDBpassword, dataDBHost As String
    Public erpDB, erpDBuser, erpDBpassword, erpDBHost As String
    Public mailAdmin, mailHost, mailUser, mailPass As String
    ''' <summary>
    ''' Load shows the port as text, and Install passes that text to the service unchanged, so a
    ''' port typed by the user is never parsed.
    ''' </summary>
    Public mailPort As Integer = 25
    Public mailSSL As Boolean
    Public VirtualPath, PhisicalPath As String

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtServiceName.Text = ServiceName
        txtApplicationName.Text = ApplicationName
        txtSrvPackageURL.Text = srvPackageURL
        txtAppPackageURL.Text = appPackageURL
        txtProjectName.Text = pProjectName
        txtAdminPassword.Text = adminPassword
        txtVirtualPath.Text = VirtualPath
        txtPhisicalPath.Text = PhisicalPath
        txtConfDB.Text = confDB
        txtConfDBuser.Text = confDBuser
        txtConfDBpassword.Text = confDBpassword
        txtConfDBHost.Text = confDBHost
        txtDataDB.Text = dataDB
        txtDataDBuser.Text = dataDBuser
        txtDataDBpassword.Text = dataDBpassword
        txtDataDBHost.Text = dataDBHost
        txtErpDB.Text = erpDB
        txtErpDBuser.Text = erpDBuser
        txtErpDBpassword.Text = erpDBpassword
        txtErpDBHost.Text = erpDBHost
        txtMailAdmin.Text = mailAdmin
        txtMailHost.Text = mailHost
        txtMailUser.Text = mailUser
        txtMailPass.Text = mailPass
        txtMailPort.Text = mailPort.ToString()
        chkMailSSL.Checked = mailSSL
    End Sub

    ''' <summary>
    ''' Creates the data database when asked, then installs the newest stable version of the
    ''' application through the service, registering the service first when WMI does not find it.
    ''' Progress and the outcome show in the status line.
    ''' </summary>
    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        ' waitForInstall calls Application.DoEvents, so clicks are handled while the install runs.
        ' The button stays disabled until the Finally block re-enables it, so a second click
        ' cannot start a second install.
        btnInstall.Enabled = False
        Try
            ' The database is created before anything else. If it fails, Catch shows the error and
            ' no package search, service registration or install happens.
            If chkDBCreate.Checked Then
                ShowStatus("Creating data database...")
                CreateDataDatabase()
            End If

            ShowStatus("Searching last version...")
            ' With NoCache set, the version list comes from the feed each time.
            Dim cache As New SourceCacheContext With {.NoCache = True}
            Dim resource As FindPackageByIdResource = Repository.Factory.GetCoreV3(New PackageSource(txtAppPackageURL.Text)).GetResource(Of FindPackageByIdResource)()
            ' Task.Run moves the async call onto a pool thread, and .Result blocks until it ends.
            ' Prerelease versions are dropped and the rest are ordered by numeric Version. For
            ' example, 1.9.0, 1.10.0 and 2.0.0-beta give 1.10.0, because 10 is greater than 9. An
            ' empty list gives Nothing.
            Dim version As NuGetVersion = Task.Run(Function() resource.GetAllVersionsAsync(txtApplicationName.Text, cache, NullLogger.Instance, CancellationToken.None)).Result.Where(Function(v) Not v.IsPrerelease).OrderByDescending(Function(v) v.Version).FirstOrDefault()
            If version Is Nothing Then Throw New ArgumentException("Package " & txtApplicationName.Text & " not found on repository " & txtAppPackageURL.Text)

            ShowStatus("Searching service...")
            Dim servicePath As String = Nothing
            Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_Service"), services As ManagementObjectCollection = searcher.Get()
                For Each service As ManagementObject In services
                    Using service
                        ' Service names are compared without regard to case, and the first match
                        ' wins.
                        If service("Name").ToString().ToLower() = txtServiceName.Text.ToLower() Then
                            ' PathName may be quoted, so the quotes are stripped to leave a file
                            ' path for Assembly.LoadFrom.
                            servicePath = service("PathName").ToString().Replace("""", "")
                            Exit For
                        End If
                    End Using
                Next
            End Using
            If servicePath Is Nothing Then
                ShowStatus("Installing service...")
                ' The path Main.InstallService returns is the one the service is loaded from
                ' below.
                servicePath = Main.InstallService(txtServicePath.Text, txtServiceName.Text, txtSrvPackageURL.Text)
            End If
            ' instance is an Object, so InstallApplication and GetInstallState are bound by name
            ' at run time.
            Dim instance = FlexyGoInstallerUtil.getServiceInstance(servicePath)

            Dim hasher As New PasswordHasher()
            ' Hashing the password and then verifying it against its own hash catches a failed
            ' hash before anything reaches the service.
            Dim passwordHash As String = hasher.HashPassword(txtAdminPassword.Text)
            If (hasher.VerifyHashedPassword(passwordHash, txtAdminPassword.Text) <> PasswordVerificationResult.Success) Then
                Throw New InvalidOperationException("Error hashing password")
            End If
            ' Every argument except the last is a string, so only the order sets them apart. Each
            ' database takes host, user, password and name, and the mail settings take address,
            ' server, password, port and user.
            Dim installAdditionalData As String = FlexyGoInstallerUtil.getInstallAdditionalData(passwordHash, txtConfDBHost.Text, txtConfDBuser.Text, txtConfDBpassword.Text, txtConfDB.Text, txtDataDBHost.Text, txtDataDBuser.Text, txtDataDBpassword.Text, txtDataDB.Text, txtErpDBHost.Text, txtErpDBuser.Text, txtErpDBpassword.Text, txtErpDB.Text, txtMailAdmin.Text, txtMailHost.Text, txtMailPass.Text, txtMailPort.Text, txtMailUser.Text, chkMailSSL.Checked)

            ShowStatus("Installing application...")
            ' The last two False values fill the service's prerelease and coreOnly parameters. The
            ' outcome is not known until the state is polled below.
            instance.InstallApplication(txtProjectName.Text, txtSite.Text, txtPhisicalPath.Text, txtVirtualPath.Text, txtApplicationName.Text, txtAppPackageURL.Text, version.OriginalVersion, txtConfDB.Text, installAdditionalData, False, False)
            ' The state is polled every 100 ms for up to 600 seconds. It is keyed by site and
            ' physical path, so both must match what InstallApplication was given. Passing Me
            ' shows each step in lblStatus.
            Dim ErrMsg As String = FlexyGoInstallerUtil.waitForInstall(Me, instance, servicePath, 600, txtSite.Text, txtPhisicalPath.Text)
            ' Both Nothing and "" mean success.
            If Not String.IsNullOrEmpty(ErrMsg) Then Throw New Exception(ErrMsg)
            ShowStatus("Installation successful")
        Catch ex As Exception
            ' Task.Result wraps what failed in an AggregateException.
            ShowStatus("Installation error: " & If(TypeOf ex Is AggregateException, ex.GetBaseException(), ex).Message)
        Finally
            btnInstall.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Creates the data database on the data instance with the data user. The name travels as a
    ''' parameter and QUOTENAME makes it an identifier.
    ''' </summary>
    Private Sub CreateDataDatabase()
        ' The connection goes to master because the new database does not exist yet, and it uses
        ' SQL authentication with the data user.
        Dim connectionString As New SqlConnectionStringBuilder With {.DataSource = txtDataDBHost.Text, .UserID = txtDataDBuser.Text, .Password = txtDataDBpassword.Text, .InitialCatalog = "master"}
        Using connection As New SqlConnection(connectionString.ConnectionString)
            connection.Open()
            ' CREATE DATABASE cannot take its name as a parameter, so the statement is built on
            ' the server. QUOTENAME brackets the name and doubles any "]", so "Data]Base" becomes
            ' [Data]]Base].
            Using command As New SqlCommand("DECLARE @sql nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@name); EXEC (@sql)", connection)
                command.Parameters.AddWithValue("@name", txtDataDB.Text)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub ShowStatus(text As String)
        lblStatus.Text = text
        ' Refresh repaints at once, because the click handler holds the UI thread between steps.
        lblStatus.Refresh()
    End Sub

End Class
