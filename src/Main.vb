' Entry point of a Windows installer that sets up an application under an IIS site, either through
' a form or unattended from the command line. Main reads defaults from an embedded XML config and
' checks administrator rights and the IIS and .NET prerequisites. It then parses slash switches
' that override those defaults, hooks assembly resolution to DLLs embedded as resources, and picks
' one of three paths: unattended install, unattended uninstall or the GUI form. The unattended
' paths find a Windows service through WMI, installing it from a NuGet feed with InstallService
' when the install path finds it missing, and get an object for that service executable from a
' helper. They call its InstallApplication or UninstallApplication method by reflection and then
' wait for the outcome. Console output goes to the parent process's console, attached on entry and
' freed in Finally blocks, and failures set the process exit code to -1; Option Compare Text makes
' the = string comparisons here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading
Imports System.Xml.Serialization
Imports Microsoft.AspNet.Identity
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports NuGet.Common
Imports NuGet.Protocol.Core.Types
Imports NuGet.Protocol
Imports NuGet.Versioning
Imports NuGet.Configuration
Imports NuGet.Packaging
Imports NuGet.Packaging.Core
Imports NuGet.PackageManagement
Imports System.Management


Class Main

    ''' <summary>
    ''' Win32 imports used to print to a console from this windowed program: every call here passes
    ''' -1, which attaches to the console of the parent process (the command prompt that launched
    ''' it), so output appears there; FreeConsole detaches again before the process ends.
    ''' </summary>
    Declare Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Int32) As Boolean
    Declare Function FreeConsole Lib "kernel32.dll" () As Boolean

    ''' <summary>
    ''' WinForms and the MsgBox dialogs need a single-threaded apartment on the main thread, so this
    ''' attribute must stay on the entry point.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()

        Try
            ' Args(0) is the executable path, so a length of 2 means exactly one switch. Because
            ' of Option Compare Text, "/?" and "/BOSS" match here regardless of case; "/?"
            ' combined with other switches skips this block and later falls into the
            ' invalid-command-line branch.
            Dim Args() As String = Environment.GetCommandLineArgs()
            If (Args.Length = 2) Then
                'Shows help
                If (Args(1) = "/?") Then
                    ' Help is printed and the process returns before the config is read or any
                    ' prerequisite is checked, so it works even without administrator rights.
                    AttachConsole(-1)
                    Console.WriteLine("")
                    Console.WriteLine("")
                    Console.WriteLine("        .-:-`                                                                                       ")
                    Console.WriteLine("     :dMMMMMMmo`                                                                                    ")
                    Console.WriteLine("    :MMM+..:dMMy                                                                                    ")
                    Console.WriteLine("  ``sMMh``  :MMm        `:/+/:.    .::.      `::-`::-        -:-    `-/+/-` `::`      `:/+/:`       ")
                    Console.WriteLine("  oMMMMMMM- :MMN     `omMMmdmMMmo` `yMMs    :NMm-`dMM/      +MMo  -hMMMMMMMy+MM+   `omMMMNMMMm+`    ")
                    Console.WriteLine("  `.sMMy..  :MMN    .mMN+`   `+NMm.  /NMd. sMMs`  .NMN.    .NMd  /MMMs.  `/mMMM+  .mMMh:   :hMMm.   ")
                    Console.WriteLine("    oMMs    :MMN    dMMs-------oMMd   `hMMmMN:     -MMm`   dMN. `NMM/       dMM+  hMMs       sMMh   ")
                    Console.WriteLine("    oMMs    :MMN    MMMNNNNNNNNNNNd    `mMMM/       /MMy  +MM:  -MMM        hMM+  NMM:       :MMN   ")
                    Console.WriteLine("    oMMs    :MMN    yMMy       `      :NMmyMMs`      sMM+.MMs    mMMo      `mMM+  yMMh`     `dMMs   ")
                    Console.WriteLine("    oMMs    :MMMo/+ `yMMd/.``:sMMs  `yMMs  :NMm-      hMMmMd     .mMMmo:-:sNMMM+  `yMMNo:-:oNMMy    ")
                    Console.WriteLine("    oMMs     sNMMMN.  -smMMMMMmy:  :mMm:    `yMMs     `mMMN.       /hNMMMmy:hMM+    -smMMMMMms-     ")
                    Console.WriteLine("               ``         ```                         `mMM/       -`   `   `mMM:        ```         ")
                    Console.WriteLine("                                                   .:/dMMy       oMNs/-.-:oNMMo                     ")
                    Console.WriteLine("                                                   +MMMm+         -sdNMMMMmh+`                      ")
                    Console.WriteLine("                                                    ``                 ``                           ")
                    Console.WriteLine("")
                    Console.WriteLine("Welcome to Flexygo custom installation.")
                    Console.WriteLine("")
                    Console.WriteLine("Valid parameters:")
                    Console.WriteLine("")
                    Console.WriteLine("-Nuget params:")
                    Console.WriteLine("	/r:""MyRepository"" 				URL or local path of Nuget repository.")
                    Console.WriteLine("	/p:""MyPackageName"" 				Name of the package.")
                    Console.WriteLine("	/s:""MyServiceName"" 				Name of the service package.")
                    Console.WriteLine("	/v:""1.5.0.1"" 				Version to install (empty for last)")
                    Console.WriteLine("")
                    Console.WriteLine("-Project params:")
                    Console.WriteLine("	/pn:""MyProjectName"" 				Project name.")
                    Console.WriteLine("	/ap:""MyAdminPassword"" 				Admin Password.")
                    Console.WriteLine("	/site:""Default Web Site"" 	IIS SIte.")
                    Console.WriteLine("	/virtualPath:""/myproject"" 			IIS Virtual Path.")
                    Console.WriteLine("	/phisicalPath:""c:\inetpub\wwwroot\myproject"" 	Project phisical path.")
                    Console.WriteLine("	/servicepath:""C:\Program Files (x86)\FlexyGoService"" 	Service phisical path.")
                    Console.WriteLine("")
                    Console.WriteLine("-Settings database params:")
                    Console.WriteLine("	/confDB:""MyConfBBDD"" 				Settings database name.")
                    Console.WriteLine("	/confDBu:""MyConfBBDDUser"" 			Settings database user.")
                    Console.WriteLine("	/confDBp:""MyConfBBDDPass"" 			Settings database password.")
                    Console.WriteLine("	/confDBh:""MyConfBBDDHost"" 			Settings database instance.")
                    Console.WriteLine("")
                    Console.WriteLine("-Maindata database params:")
                    Console.WriteLine("	/dataDB:""MyDataBBDD"" 				Maindata database name.")
                    Console.WriteLine("	/dataDBu:""MyDataBBDDUser"" 			Maindata database user.")
                    Console.WriteLine("	/dataDBp:""MyDataBBDDPass"" 			Maindata database password.")
                    Console.WriteLine("	/dataDBh:""MyDataBBDDHost"" 			Maindata database instance.")
                    Console.WriteLine("")
                    Console.WriteLine("-Mail params:")
                    Console.WriteLine("	/mailAdmin:""admin@mycompany.com"" 		Admin mail.")
                    Console.WriteLine("	/mailHost:""mail.mycompany.com"" 			Admin mail smtp.")
                    Console.WriteLine("	/mailUser:""MymailUser"" 				Admin mail user.")
                    Console.WriteLine("	/mailPass:""MyMailPassword"" 			Admin Mail password.")
                    Console.WriteLine("	/mailPort:""25"" 					Mail port.")
                    Console.WriteLine("	/mailSSL:""[true|false]"" 			Enables SSL authorization")
                    Console.WriteLine("")
                    Console.WriteLine("-Other:")
                    Console.WriteLine("	/unatended 				Install flexygo without UI")
                    Console.WriteLine("	/uninstall 				Uninstall flexygo without UI")
                    FreeConsole()
                    Application.Exit()
                    Exit Sub
                End If
                'Boss helper
                If (Args(1) = "/boss") Then
                    ' Prints a fixed block of text to the attached console and ends, also before
                    ' any prerequisite check.
                    AttachConsole(-1)
                    WriteBoss()
                    FreeConsole()
                    Application.Exit()
                    Exit Sub
                End If
            End If

            'Initial configuration
            Dim config = ReadConfig()
            ' Values from the embedded config act as defaults; the /s, /p and /r switches parsed
            ' later overwrite them.
            Dim ServiceName As String = config.serviceName
            Dim ApplicationName As String = config.appName
            Dim appPackageURL As String = config.appNugetURL
            Dim srvPackageURL As String = config.srvNugetURL
            ' An empty version is kept unless /v: gives one; UnatendedInstall then looks up the
            ' newest stable version on the application feed.
            Dim ApplicationVersion As String = ""

            Dim pProjectName As String = ""
            Dim adminPassword As String = ""
            'Phisical path of the service
            Dim ServicePath As String = ""
            'Iis path
            Dim pPhysicalPath As String = ""
            Dim pVirtualPath As String = ""


            Dim confDB As String = ""
            Dim confDBuser As String = ""
            Dim confDBpassword As String = ""
            Dim confDBHost As String = ""
            Dim dataDB As String = ""
            Dim dataDBuser As String = ""
            Dim dataDBpassword As String = ""
            Dim dataDBHost As String = ""
            ' No switch sets the erp values, so on every path they reach the installer and the
            ' form as empty strings.
            Dim erpDB As String = ""
            Dim erpDBuser As String = ""
            Dim erpDBpassword As String = ""
            Dim erpDBHost As String = ""

            Dim mailAdmin As String = ""
            Dim mailHost As String = ""
            Dim mailUser As String = ""
            Dim mailPass As String = ""
            ' The mail port stays 25 unless a numeric /mailPort: is given, and SSL stays off
            ' unless /mailSSL: says true.
            Dim mailPort As Integer = 25
            Dim mailSSL As Boolean = False

            Dim runUnatendedInstall As Boolean = False
            Dim unatendedUninstall As Boolean = False
            Dim pSite As String = ""

            'Validates requeriments
            If Not (IsAdministrator()) Then
                ' Administrator rights and IIS 6 or later are hard requirements that end Main at
                ' once; the four checks after them only ask for confirmation. All of them run
                ' before the switches are parsed, so even an /unatended run can stop on a dialog
                ' that needs an answer.
                MsgBox("This application has to be run with administrative privileges", vbCritical Or vbOKOnly, "FlexyGo Installer")
                Exit Sub
            End If
            If Not (IsIISInstalled()) Then
                MsgBox("Can't find IIS installed on this host", vbCritical Or vbOKOnly, "FlexyGo Installer")
                Exit Sub
            End If
            If Not (IsASPNET40Installed()) Then
                ' Each soft check offers Yes/No; only No ends Main, Yes continues with the
                ' prerequisite missing.
                If MsgBox("Can't find ASP.NET 4.0 installed on this host. Continue?", vbCritical Or vbYesNo, "FlexyGo Installer") = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
            If Not (IsNETFramework45Installed()) Then
                If MsgBox("Can't find .NET Framework v4.5 installed on this host. Continue?", vbCritical Or vbYesNo, "FlexyGo Installer") = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
            If Not (IsIISASPNET45Installed()) Then
                If MsgBox("Can't find ASP.NET v4.5 component installed on this IIS server. Continue?", vbCritical Or vbYesNo, "FlexyGo Installer") = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
            If Not (IsIISStaticContentInstalled()) Then
                If MsgBox("Can't find static content component installed on this IIS server. Continue?", vbCritical Or vbYesNo, "FlexyGo Installer") = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            'Looks for custom settings
            If Args.Length > 0 Then
                ' Each argument is matched by its lowercased prefix, and the length test requires
                ' at least one character after the prefix, so a bare "/p:" (length 3) matches
                ' nothing and lands in the invalid branch; leave a switch out instead of giving it
                ' empty. A switch given twice keeps its last value, and order between different
                ' switches does not matter.
                For i As Integer = 1 To Args.Length - 1
                    Dim s As String = Args(i)
                    If (s.Length > 3) AndAlso (s.ToLower().StartsWith("/s:")) Then
                        ' Leading and trailing double quotes are stripped from every value, so an
                        ' argument that still carries them, such as /s:"MySvc", becomes MySvc.
                        ServiceName = s.Substring(3).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 3) AndAlso (s.ToLower().StartsWith("/p:")) Then
                        ApplicationName = s.Substring(3).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 3) AndAlso (s.ToLower().StartsWith("/r:")) Then
                        ' One repository switch sets both the service feed and the application
                        ' feed; they cannot be given separately on the command line.
                        srvPackageURL = s.Substring(3).TrimStart(""""c).TrimEnd(""""c)
                        appPackageURL = s.Substring(3).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 3) AndAlso (s.ToLower().StartsWith("/v:")) Then
                        ApplicationVersion = s.Substring(3).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 4) AndAlso (s.ToLower().StartsWith("/pn:")) Then
                        pProjectName = s.Substring(4).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 4) AndAlso (s.ToLower().StartsWith("/ap:")) Then
                        adminPassword = s.Substring(4).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 8) AndAlso (s.ToLower().StartsWith("/confdb:")) Then
                        confDB = s.Substring(8).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/confdbu:")) Then
                        confDBuser = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/confdbp:")) Then
                        confDBpassword = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/confdbh:")) Then
                        confDBHost = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 8) AndAlso (s.ToLower().StartsWith("/datadb:")) Then
                        dataDB = s.Substring(8).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/datadbu:")) Then
                        dataDBuser = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/datadbp:")) Then
                        dataDBpassword = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/datadbh:")) Then
                        dataDBHost = s.Substring(9).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 11) AndAlso (s.ToLower().StartsWith("/mailadmin:")) Then
                        mailAdmin = s.Substring(11).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 10) AndAlso (s.ToLower().StartsWith("/mailhost:")) Then
                        mailHost = s.Substring(10).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 10) AndAlso (s.ToLower().StartsWith("/mailuser:")) Then
                        mailUser = s.Substring(10).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 10) AndAlso (s.ToLower().StartsWith("/mailpass:")) Then
                        mailPass = s.Substring(10).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 10) AndAlso (s.ToLower().StartsWith("/mailport:")) Then
                        ' Only numeric text replaces the default: "/mailPort:587" gives 587, while
                        ' "/mailPort:abc" leaves 25 in place without any error.
                        If IsNumeric(s.Substring(10).TrimStart(""""c).TrimEnd(""""c)) Then
                            mailPort = CInt(s.Substring(10).TrimStart(""""c).TrimEnd(""""c))
                        End If
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/mailssl:")) Then
                        ' Only the text "true" in any case turns SSL on; any other value, "yes"
                        ' included, leaves it False.
                        If (s.Substring(9).TrimStart(""""c).TrimEnd(""""c).ToLower() = "true") Then
                            mailSSL = True
                        End If
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/unatended")) Then
                        runUnatendedInstall = True
                    ElseIf (s.Length > 9) AndAlso (s.ToLower().StartsWith("/uninstall")) Then
                        unatendedUninstall = True
                    ElseIf (s.Length > 6) AndAlso (s.ToLower().StartsWith("/site:")) Then
                        pSite = s.Substring(6).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 13) AndAlso (s.ToLower().StartsWith("/virtualpath:")) Then
                        pVirtualPath = s.Substring(13).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 14) AndAlso (s.ToLower().StartsWith("/phisicalpath:")) Then
                        pPhysicalPath = s.Substring(14).TrimStart(""""c).TrimEnd(""""c)
                    ElseIf (s.Length > 14) AndAlso (s.ToLower().StartsWith("/servicepath:")) Then
                        ' The prefix "/servicepath:" is 13 characters long, so Substring(13)
                        ' leaves just the path.
                        ServicePath = s.Substring(13).TrimStart(""""c).TrimEnd(""""c)
                    Else
                        ' Any unrecognised argument prints the usage text and ends Main without
                        ' running any mode, even if earlier arguments were valid; because parsing
                        ' follows the prerequisite checks, this message only appears once those
                        ' have passed.
                        AttachConsole(-1)
                        Console.WriteLine("")
                        Console.WriteLine("Invalid command line")
                        Console.WriteLine("")
                        Console.WriteLine("Valid parameters:")
                        Console.WriteLine("")
                        Console.WriteLine("Nuget params:")
                        Console.WriteLine("/r:""MyRepository"" 				URL or local path of Nuget repository.")
                        Console.WriteLine("/p:""MyPackageName"" 				Name of the package.")
                        Console.WriteLine("/s:""MyServiceName"" 				Name of the service package.")
                        Console.WriteLine("/v:""1.5.0.1"" 				Version to install (empty for last)")
                        Console.WriteLine("")
                        Console.WriteLine("Project params:")
                        Console.WriteLine("/pn:""MyProjectName"" 				Project name.")
                        Console.WriteLine("/ap:""MyAdminPassword"" 				Admin Password.")
                        Console.WriteLine("/site:""Default Web Site"" 				IIS SIte.")
                        Console.WriteLine("/virtualPath:""/myproject"" 				IIS Virtual Path.")
                        Console.WriteLine("/phisicalPath:""c:\inetpub\wwwroot\myproject"" 				Project phisical path.")
                        Console.WriteLine("/servicepath:""C:\Program Files (x86)\FlexyGoService"" 				Service phisical path.")
                        Console.WriteLine("")
                        Console.WriteLine("Settings database params:")
                        Console.WriteLine("/confDB:""MyConfBBDD"" 				Settings database name.")
                        Console.WriteLine("/confDBu:""MyConfBBDDUser"" 				Settings database user.")
                        Console.WriteLine("/confDBp:""MyConfBBDDPass"" 				Settings database password.")
                        Console.WriteLine("/confDBh:""MyConfBBDDHost"" 				Settings database instance.")
                        Console.WriteLine("")
                        Console.WriteLine("Maindata database params:")
                        Console.WriteLine("/dataDB:""MyDataBBDD"" 				Maindata database name.")
                        Console.WriteLine("/dataDBu:""MyDataBBDDUser"" 				Maindata database user.")
                        Console.WriteLine("/dataDBp:""MyDataBBDDPass"" 				Maindata database password.")
                        Console.WriteLine("/dataDBh:""MyDataBBDDHost"" 				Maindata database instance.")
                        Console.WriteLine("")
                        Console.WriteLine("Mail params:")
                        Console.WriteLine("/mailAdmin:""admin@mycompany.com"" 				Admin mail.")
                        Console.WriteLine("/mailHost:""mail.mycompany.com"" 				Admin mail smtp.")
                        Console.WriteLine("/mailUser:""MymailUser"" 				Admin mail user.")
                        Console.WriteLine("/mailPass:""MyMailPassword"" 				Admin Mail password.")
                        Console.WriteLine("/mailPort:""25"" 				Mail port.")
                        Console.WriteLine("/mailSSL:""[true|false]"" 				Enables SSL authorization")
                        Console.WriteLine("")
                        Console.WriteLine("Other:")
                        Console.WriteLine("/unatended 				Install flexygo without UI")
                        Console.WriteLine("/uninstall 				Unnstall flexygo without UI")
                        FreeConsole()
                        Application.Exit()
                        Exit Sub
                    End If
                Next
            End If

            'Loads assemblies embedded as resources
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender As Object, resolveArgs As ResolveEventArgs) As Assembly
                                                                    ' Handler for assemblies the runtime cannot find on
                                                                    ' disk: it turns the requested display name into its
                                                                    ' simple name and looks for a manifest resource
                                                                    ' named with the fixed prefix, that name and ".dll".
                                                                    ' For example a request for "NuGet.Protocol,
                                                                    ' Version=..., Culture=neutral" looks for the prefix
                                                                    ' followed by "NuGet.Protocol.dll". It is registered
                                                                    ' before any mode runs, so the code in those modes
                                                                    ' can load libraries packed inside this executable.
                                                                    Dim resourceName = "FlexyGoInstaller." + New AssemblyName(resolveArgs.Name).Name + ".dll"

                                                                    Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)

                                                                        ' When no matching resource exists the handler
                                                                        ' returns Nothing, which leaves the load to fail as
                                                                        ' it would without the handler.
                                                                        If stream IsNot Nothing Then

                                                                            Dim data As Byte() = New Byte(CInt(stream.Length)) {}

                                                                            stream.Read(data, 0, data.Length)

                                                                            Return Assembly.Load(data)
                                                                        End If
                                                                    End Using

                                                                    Return Nothing
                                                                End Function

            ' The unattended install wins when both /unatended and /uninstall are given; the GUI
            ' runs only when neither is present.
            If runUnatendedInstall Then
                'Unnatended install
                If pSite = "" Then
                    ' The unattended install falls back to the "Default Web Site" site and a fixed
                    ' service folder when none was given.
                    pSite = "Default Web Site"
                End If
                If ServicePath = "" Then
                    ServicePath = "C:\Program Files (x86)\FlexyGoService"
                End If
                UnatendedInstall(ServiceName, pProjectName, pSite, pPhysicalPath, pVirtualPath, ApplicationName, appPackageURL, srvPackageURL, ApplicationVersion, confDB, adminPassword, confDBHost, confDBuser, confDBpassword, dataDBHost, dataDBuser, dataDBpassword, dataDB, erpDBHost, erpDBuser, erpDBpassword, erpDB, mailAdmin, mailHost, mailPass, mailPort.ToString(), mailUser, mailSSL, ServicePath)
            ElseIf unatendedUninstall Then
                'Uninstall command
                If pSite = "" Then
                    pSite = "Default Web Site"
                End If
                ' Uninstall needs only the service name, the IIS location and the application
                ' name; feed, version and database settings are not used on this path.
                UninstallApplication(ServiceName, pProjectName, pSite, pPhysicalPath, pVirtualPath, ApplicationName)
            Else
                'GUI Install 
                Application.EnableVisualStyles()
                Dim frmMain As New frmMain()
                ' The form is styled from the config: backColor goes through
                ' ColorTranslator.FromHtml (HTML hex or named colours), and logo names an entry in
                ' the project resources that is cast to a Bitmap.
                frmMain.BackColor = System.Drawing.ColorTranslator.FromHtml(config.backColor)
                frmMain.picFlexyGo.Image = CType(My.Resources.ResourceManager.GetObject(config.logo), Bitmap)
                frmMain.lblWelcome.Text = "Welcome to the " & config.tradeMark & " installer"

                ' Command-line values are handed to the form's fields before it is shown; the
                ' version, site and service path parsed above are not among them.
                frmMain.ServiceName = ServiceName
                frmMain.ApplicationName = ApplicationName
                frmMain.srvPackageURL = srvPackageURL
                frmMain.appPackageURL = appPackageURL
                frmMain.pProjectName = pProjectName
                frmMain.adminPassword = adminPassword

                frmMain.confDB = confDB
                frmMain.confDBuser = confDBuser
                frmMain.confDBpassword = confDBpassword
                frmMain.confDBHost = confDBHost
                frmMain.dataDB = dataDB
                frmMain.dataDBuser = dataDBuser
                frmMain.dataDBpassword = dataDBpassword
                frmMain.dataDBHost = dataDBHost
                frmMain.erpDB = erpDB
                frmMain.erpDBuser = erpDBuser
                frmMain.erpDBpassword = erpDBpassword
                frmMain.erpDBHost = erpDBHost

                frmMain.mailAdmin = mailAdmin
                frmMain.mailHost = mailHost
                frmMain.mailUser = mailUser
                frmMain.mailPass = mailPass
                frmMain.mailPort = mailPort
                frmMain.mailSSL = mailSSL

                frmMain.VirtualPath = pVirtualPath
                frmMain.PhisicalPath = pPhysicalPath

                ' The config decides whether the option to create the data database is offered at
                ' all.
                frmMain.chkDBCreate.Visible = config.canCreateDataBBDD

                ' Blocks until the form closes; the GUI path then leaves Main normally.
                Application.Run(frmMain)
            End If

        Catch ex As Exception
            ' Any exception escaping the chosen mode, including a config that fails to
            ' deserialize, is shown in a dialog instead of crashing the process.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "FlexyGoInstaller.Main")
        End Try

    End Sub

    ''' <summary>
    ''' Removes an application through the already installed service: it finds the service
    ''' executable with WMI, calls UninstallApplication on the object the helper returns for it, and
    ''' waits for that work to finish. Messages go to the parent console, and on failure the exit
    ''' code becomes -1; the process is asked to exit in every case.
    ''' </summary>
    Public Shared Sub UninstallApplication(ServiceName As String, pProjectName As String,
                         pSite As String,
                         pPhysicalPath As String,
                         pVirtualPath As String,
                         ApplicationName As String)

        Try
            AttachConsole(-1)

            Console.WriteLine("Searching service...")

            Dim ServiceExePath As String = ""
            ' Lists all Windows services through WMI and compares names case-insensitively; each
            ' WMI object is disposed as the loop moves on, and the loop stops at the first match.
            Using searcher = New ManagementObjectSearcher("SELECT * FROM Win32_Service"), collection = searcher.Get()
                For Each wmiObj In collection
                    Using wmiObj
                        If wmiObj("Name").ToString.ToLower.Equals(ServiceName.ToLower) Then
                            ' PathName holds the registered command line of the service; quotes
                            ' are removed so a path such as "C:\Svc\Svc.exe" with surrounding
                            ' quotes becomes a plain file path.
                            ServiceExePath = wmiObj("PathName").ToString().Replace("""", "")
                            Exit For
                        End If
                    End Using
                Next
            End Using


            Console.WriteLine("Getting service instance...")

            ' When no service matched, ServiceExePath is still empty here; unlike the install
            ' path, nothing installs the service first.
            Dim instance = FlexyGoInstallerUtil.getServiceInstance(ServiceExePath)

            Dim methodName As String = "UninstallApplication"
            ' Six positional arguments whose order must match the UninstallApplication method of
            ' the service object; the last one is passed as an empty string.
            Dim parameters() As Object = New Object() {
                pProjectName,
                pSite,
                pPhysicalPath,
                pVirtualPath,
                ApplicationName,
                ""}
            ' The method is looked up by name only; if the object has no such method GetMethod
            ' returns Nothing and the Invoke line throws, which the Catch reports as an uninstall
            ' error.
            instance.GetType().GetMethod(methodName).Invoke(instance, parameters)

            Console.WriteLine("Uninstalling application...")
            ' The call above only starts the work; waitForInstall is given the same object,
            ' executable path, site and physical path plus the value 600 and returns an error
            ' text. Nothing or an empty string counts as success, any other text becomes an
            ' exception.
            Dim ErrMsg As String = FlexyGoInstallerUtil.waitForInstall(Nothing, instance, ServiceExePath, 600, pSite, pPhysicalPath)
            If ErrMsg IsNot Nothing Then
                If ErrMsg.Length > 0 Then
                    Throw New Exception("Uninstall ERROR" & vbCrLf & ErrMsg & vbCrLf)
                End If
            End If
            Console.WriteLine("Uninstall successful")

        Catch ex As Exception
            Console.WriteLine("Uninstall error: " & ex.Message)
            ' A -1 exit code lets scripts that run the unattended uninstall detect the failure,
            ' since no dialog is shown on this path.
            Environment.ExitCode = -1
        Finally
            FreeConsole()
            ' Runs on success and failure alike, so the console is always released before the
            ' process is asked to exit.
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Unattended install: it resolves the version when none was given, finds or installs the
    ''' service, and hashes the admin password. It then packs the database and mail settings into
    ''' one string with a helper, calls InstallApplication on the service object by reflection, and
    ''' waits for the result. Failures are printed and set the exit code to -1.
    ''' </summary>
    Public Shared Sub UnatendedInstall(ServiceName As String, pProjectName As String,
                         pSite As String,
                         pPhysicalPath As String,
                         pVirtualPath As String,
                         ApplicationName As String, appPackageURL As String, srvPackageURL As String, ApplicationVersion As String, confDB As String, adminPassword As String, confDBHost As String, confDBuser As String, confDBpassword As String, dataDBHost As String, dataDBuser As String, dataDBpassword As String, dataDB As String, erpDBHost As String, erpDBuser As String, erpDBpassword As String, erpDB As String, mailAdmin As String, mailHost As String, mailPass As String, mailPort As String, mailUser As String, mailSSL As Boolean, ServicePath As String)

        Try
            AttachConsole(-1)

            Console.WriteLine("Searching last version...")
            If ApplicationVersion = "" Then
                'Last version of app on repository
                Dim cache As SourceCacheContext = New SourceCacheContext With {
                    .NoCache = True
                }

                ' Only when no version was given, the application feed is opened as a NuGet source
                ' and every published version of the package is listed with caching disabled, so a
                ' version just pushed is seen.
                Dim repo As SourceRepository = NuGet.Protocol.Core.Types.Repository.Factory.GetCoreV3(New PackageSource(appPackageURL))
                Dim resource As FindPackageByIdResource = repo.GetResource(Of FindPackageByIdResource)


                ApplicationVersion = resource.GetAllVersionsAsync(ApplicationName, cache, NullLogger.Instance, CancellationToken.None).Result.Where(Function(version) Not version.IsPrerelease).OrderByDescending(Function(version) version.Version).FirstOrDefault().OriginalVersion
                Console.WriteLine("Installing version " & ApplicationVersion)

            End If

            Console.WriteLine("Searching service...")

            Dim ServiceExePath As String = ""
            ' Same WMI lookup as in UninstallApplication: the first service whose name matches
            ' case-insensitively supplies the executable path without quotes.
            Using searcher = New ManagementObjectSearcher("SELECT * FROM Win32_Service"), collection = searcher.Get()
                For Each wmiObj In collection
                    Using wmiObj
                        If wmiObj("Name").ToString.ToLower.Equals(ServiceName.ToLower) Then
                            ServiceExePath = wmiObj("PathName").ToString().Replace("""", "")
                            Exit For
                        End If
                    End Using
                Next
            End Using


            If ServiceExePath = "" Then
                ' Reached only when no service with this name is registered. The service package
                ' is looked up on srvPackageURL, and the returned exe path takes the place of the
                ' WMI PathName.
                ServiceExePath = InstallService(ServicePath, ServiceName, srvPackageURL)
            End If

            Console.WriteLine("Getting service instance...")

            ' From here on, ServiceExePath names either the registered service executable or the
            ' file InstallService just put in place.
            Dim instance = FlexyGoInstallerUtil.getServiceInstance(ServiceExePath)

            Dim methodName As String = "InstallApplication"

            ' The admin password is hashed with the ASP.NET Identity hasher and verified straight
            ' away; if the hash does not verify, the password is cleared and the install stops
            ' before anything is sent to the service.
            Dim hasher As New PasswordHasher()
            Dim passwordHash As String = hasher.HashPassword(adminPassword)
            If (hasher.VerifyHashedPassword(passwordHash, adminPassword) <> PasswordVerificationResult.Success) Then
                adminPassword = Nothing
                Throw New InvalidOperationException("Error hashing password")
            End If
            ' The hash, not the plain password, goes into the additional data; the plain password
            ' is not part of the parameter list below. mailPort arrives here as text because Main
            ' converted it with ToString.
            Dim installAdditionalData As String = FlexyGoInstallerUtil.getInstallAdditionalData(passwordHash, confDBHost, confDBuser, confDBpassword, confDB, dataDBHost, dataDBuser, dataDBpassword, dataDB, erpDBHost, erpDBuser, erpDBpassword, erpDB, mailAdmin, mailHost, mailPass, mailPort, mailUser, mailSSL)

            ' Eleven positional arguments whose order must match the InstallApplication method of
            ' the service object; the two trailing False values disable prerelease packages and a
            ' core-only install.
            Dim parameters() As Object = New Object() {
                pProjectName,
                pSite,
                pPhysicalPath,
                pVirtualPath,
                ApplicationName,
                appPackageURL,
                ApplicationVersion,
                confDB,
                installAdditionalData,
                False, 'Install prerelease
                False 'Install core only
            }
            instance.GetType().GetMethod(methodName).Invoke(instance, parameters)

            Console.WriteLine("Installing application...")
            ' The invoked method only starts the installation; the helper waits on the same
            ' object, and any non-empty text it returns is turned into an installation error.
            Dim ErrMsg As String = FlexyGoInstallerUtil.waitForInstall(Nothing, instance, ServiceExePath, 600, pSite, pPhysicalPath)
            If ErrMsg IsNot Nothing Then
                If ErrMsg.Length > 0 Then
                    Throw New Exception("Installation ERROR" & vbCrLf & ErrMsg & vbCrLf)
                End If
            End If
            Console.WriteLine("Installation successful")


        Catch ex As Exception
            ' The exit code is set before the message is written, so scripts see -1 for every
            ' failure reaching this Catch, including version lookup, service install and hashing
            ' errors.
            Environment.ExitCode = -1
            Console.WriteLine("Installation error: " & ex.Message)
        Finally
            FreeConsole()
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Installs the Windows service from the newest stable package on the service feed: the package
    ''' is downloaded into a per-user work folder, its content folder is copied into ServicePath,
    ''' and the service executable is run with /i and started. It returns the path of that
    ''' executable, which the caller uses in place of the WMI path. Errors are not caught here, so
    ''' they surface in UnatendedInstall's Catch.
    ''' </summary>
    Public Shared Function InstallService(ServicePath As String, ServiceName As String, srvPackageURL As String) As String

        Console.WriteLine("Connecting to service server...")
        'Last service version on repository
        Dim cache As SourceCacheContext = New SourceCacheContext With {
            .NoCache = True
        }
        Dim service_repo As SourceRepository = NuGet.Protocol.Core.Types.Repository.Factory.GetCoreV3(New PackageSource(srvPackageURL))
        Dim service_resource As FindPackageByIdResource = service_repo.GetResource(Of FindPackageByIdResource)
        ' The package id is the service name; prerelease versions are ignored, and a feed without
        ' any stable version of it stops the install with an ArgumentException naming the package
        ' and feed.
        Dim versions As IEnumerable(Of NuGetVersion) = service_resource.GetAllVersionsAsync(ServiceName, cache, NullLogger.Instance, CancellationToken.None).Result.Where(Function(version) Not version.IsPrerelease)
        If versions.Count = 0 Then
            Throw New ArgumentException("Package " & ServiceName & " not found on repository " & srvPackageURL)
        End If
        ' Sorting on the numeric part picks the highest stable release, for example 2.1.0 over
        ' 2.0.5.
        Dim ServiceVersion As NuGetVersion = versions.OrderByDescending(Function(version) version.Version).FirstOrDefault()


        ' The work folder lives under the user's roaming application data and is deleted
        ' recursively and recreated on every call, so earlier downloads never mix with this one.
        Dim Path As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        If Not Path.EndsWith("\") Then Path &= "\"
        Path &= "FlexyGoInstaller\"

        If Directory.Exists(Path) Then Directory.Delete(Path, True)
        Directory.CreateDirectory(Path)

        Console.WriteLine("Downloading service...")

        ' Default location of the unpacked package inside the work folder, id then version, each
        ' followed by a backslash; for a local feed it is replaced after extraction below.
        Dim SrcPath As String = Path & ServiceName & "\" & ServiceVersion.OriginalVersion & "\"
        Dim packageIdentity As PackageIdentity = New PackageIdentity(ServiceName, ServiceVersion)
        Dim downloadContext As PackageDownloadContext = New PackageDownloadContext(New SourceCacheContext())
        ' The async download runs on a pool thread and is awaited with Result, so this method
        ' blocks until the package is available and the work folder is used as the download
        ' target.
        Dim downloadResult As DownloadResourceResult = Task.Run(Function() PackageDownloader.GetDownloadResourceResultAsync(service_repo, packageIdentity, downloadContext, Path, NullLogger.Instance, CancellationToken.None)).Result

        ' Only file-system feeds are extracted here, side by side into "<id>.<version>\", which
        ' SrcPath then names. The copy below reads SrcPath & "content\".
        If (service_repo.PackageSource.SourceUri.IsFile) Then

            'Local repo!
            Dim nugetSettings As ISettings = Settings.LoadDefaultSettings(service_repo.PackageSource.Source)
            Dim packagePathResolver As PackagePathResolver = New PackagePathResolver(Path, useSideBySidePaths:=True)
            Dim extractionContext As PackageExtractionContext = New PackageExtractionContext(
                packageSaveMode:=NuGet.Packaging.PackageSaveMode.Defaultv3,
                xmlDocFileSaveMode:=NuGet.Packaging.XmlDocFileSaveMode.Skip,
                clientPolicyContext:=NuGet.Packaging.Signing.ClientPolicyContext.GetClientPolicy(nugetSettings, NullLogger.Instance),
                logger:=NullLogger.Instance)


            ' Extraction reads the downloaded package stream, so it has to finish (Wait) before
            ' the download result is disposed below.
            PackageExtractor.ExtractPackageAsync(downloadResult.PackageSource, downloadResult.PackageStream, packagePathResolver, extractionContext, CancellationToken.None).Wait()
            SrcPath = Path & packagePathResolver.GetPackageDirectoryName(packageIdentity) & "\"
        End If
        ' Disposing the result releases the package stream on both feed kinds once nothing reads
        ' it any more.
        downloadResult.Dispose()

        ' Just below, any existing ServicePath is deleted with everything in it and created empty,
        ' so files from an earlier service install do not survive.
        Console.WriteLine("Installing service...")

        'Installs service business
        If Directory.Exists(ServicePath) Then Directory.Delete(ServicePath, True)
        Directory.CreateDirectory(ServicePath)

        ' Only the package's content folder is deployed; both directory strings end in a
        ' backslash, which the prefix replacement below relies on.
        Dim SourceDirectory As String = SrcPath & "content\"
        Dim TargetDirectory As String = ServicePath
        If Not TargetDirectory.EndsWith("\") Then TargetDirectory = TargetDirectory & "\"

        'Directory structure
        For Each dirPath As String In Directory.GetDirectories(SourceDirectory, "*", SearchOption.AllDirectories)
            ' Target paths are made by swapping the source prefix for the target one: with source
            ' "...\Svc.2.1.0\content\" and target "D:\Svc\", the folder
            ' "...\Svc.2.1.0\content\bin\x64" becomes "D:\Svc\bin\x64".
            Dim targetDirPath As String = dirPath.Replace(SourceDirectory, TargetDirectory)
            Directory.CreateDirectory(targetDirPath)
        Next

        'Files
        For Each filePath As String In Directory.GetFiles(SourceDirectory, "*.*", SearchOption.AllDirectories)
            Dim targetFilePath As String = filePath.Replace(SourceDirectory, TargetDirectory)
            ' Folders are created first so every file copy has its parent; True overwrites, though
            ' the target was emptied just before.
            File.Copy(filePath, targetFilePath, True)
        Next


        Console.WriteLine("Installing service..." & vbCrLf)
        ' The executable is expected at the root of the copied content and named exactly after the
        ' service; this same path is returned to the caller.
        Dim installerPath As String = TargetDirectory & ServiceName & ".exe"
        Dim installerProcess As New Process
        installerProcess.StartInfo.WorkingDirectory = ServicePath
        installerProcess.StartInfo.FileName = installerPath
        ' The service executable registers itself when run with /i; it runs hidden with the
        ' service folder as working directory.
        installerProcess.StartInfo.Arguments = "/i"
        installerProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        installerProcess.Start()
        ' The exit code of the registration run is not read; whether it worked is judged
        ' afterwards by asking the service controller for the service.
        installerProcess.WaitForExit()
        installerProcess.Dispose()

        Console.WriteLine("Starting service..." & vbCrLf)

        Dim svcInstalled As Boolean = False
        Dim svc As ServiceController = New ServiceController()
        svc.ServiceName = ServiceName

        Try
            ' Reading Status throws when no service of that name is registered, which is how the
            ' flag below tells an installed service from a missing one.
            Dim status = svc.Status
            svcInstalled = True
        Catch ex As Exception
            svcInstalled = False
        End Try
        If Not svcInstalled Then Throw New InvalidOperationException("Service was not succesfully installed")


        ' A service that is already running is left as it is; otherwise it is started, its cached
        ' state refreshed, and the method waits for Running.
        If Not svc.Status = ServiceControllerStatus.Running Then
            svc.Start()
            svc.Refresh()
            ' A service that does not report Running within a minute ends the install with a
            ' timeout error.
            svc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(1))
        End If

        svc.Close()
        svc.Dispose()

        ' Assigning to the function name sets the return value: the full path of the copied
        ' service executable.
        InstallService = installerPath
    End Function


    ''' <summary>
    ''' Builds the installer settings by XML-deserializing the text resource "config" into
    ''' InstallerConfig; a malformed resource throws, which Main's Catch shows in a dialog.
    ''' </summary>
    Public Shared Function ReadConfig() As InstallerConfig

        Dim serializer As XmlSerializer = New XmlSerializer(GetType(InstallerConfig))
        Using reader As TextReader = New StringReader(My.Resources.config)
            Return CType(serializer.Deserialize(reader), InstallerConfig)
        End Using

    End Function

    ''' <summary>
    ''' True only when the current Windows token is in the built-in Administrators role; under UAC
    ''' an unelevated process gets a filtered token and this returns False. Any error is shown in a
    ''' dialog and counts as not being an administrator.
    ''' </summary>
    Public Shared Function IsAdministrator() As Boolean
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal = New WindowsPrincipal(identity)
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As System.Exception
            MsgBox("Error checking for administrator privileges." & ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks for IIS through the InetStp key under HKLM and its MajorVersion value.
    ''' </summary>
    Public Shared Function IsIISInstalled() As Boolean
        Try
            ' IIS adds a registry value to these locations in the registry
            Dim const_Installed_Key As String = "Software\Microsoft\InetStp"

            ' Open the reg key for the major version of IIS
            ' Return null if it did not open successfully.
            Using installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey(const_Installed_Key)

                ' If the key is null, then this version of IIS is not installed.
                If (installed_key Is Nothing) Then
                    Return False
                End If

                ' Return the value of whether or not the key exists
                Dim value As Object = installed_key.GetValue("MajorVersion")
                ' A MajorVersion of 10 or 7 passes, 5 fails, and a missing value fails; a missing
                ' key, a non-numeric value or any error (after a dialog) also ends in False.
                If value IsNot Nothing AndAlso CInt(value) >= 6 Then
                    Return True
                End If
            End Using

        Catch ex As System.Exception
            MsgBox("Error checking for IIS prerequisites." & ex.ToString)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Reads the IIS Components key under HKLM for the ASPNET45 value.
    ''' </summary>
    Public Shared Function IsIISASPNET45Installed() As Boolean
        Try
            ' IIS adds a registry value to these locations in the registry
            Dim const_Installed_Key As String = "Software\Microsoft\InetStp\Components"

            ' Open the reg key of the IIS components
            ' Return null if it did not open successfully.
            Using installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey(const_Installed_Key)

                ' If the key is null, then the component is not installed.
                If (installed_key Is Nothing) Then
                    Return False
                End If

                ' Return the value of whether or not the key exists
                Dim value As Object = installed_key.GetValue("ASPNET45")
                ' Only a value of exactly 1 counts as installed; a missing key, a missing value, 0
                ' or an error all give False.
                If value IsNot Nothing AndAlso CInt(value) = 1 Then
                    Return True
                End If
            End Using

        Catch ex As System.Exception
            MsgBox("Error checking for IIS ASP.NET 4.5 component." & ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same pattern as the ASP.NET 4.5 component check, for the StaticContent value.
    ''' </summary>
    Public Shared Function IsIISStaticContentInstalled() As Boolean
        Try
            ' IIS adds a registry value to these locations in the registry
            Dim const_Installed_Key As String = "Software\Microsoft\InetStp\Components"

            ' Open the reg key of the IIS components
            ' Return null if it did not open successfully.
            Using installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey(const_Installed_Key)

                ' If the key is null, then the component is not installed.
                If (installed_key Is Nothing) Then
                    Return False
                End If

                ' Return the value of whether or not the key exists
                Dim value As Object = installed_key.GetValue("StaticContent")
                ' Again exactly 1 means installed; every other outcome falls through to False.
                If value IsNot Nothing AndAlso CInt(value) = 1 Then
                    Return True
                End If
            End Using

        Catch ex As System.Exception
            MsgBox("Error checking for IIS static content component." & ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Unlike the IIS checks, this one ends in True when the key exists but has no usable
    ''' DllFullPath value; only a missing key, a path to a file that is not on disk, or an error
    ''' give False.
    ''' </summary>
    Public Shared Function IsASPNET40Installed() As Boolean
        Try
            ' ASP.NET adds a registry value to these locations in the registry
            Dim const_Installed_Key As String = "Software\Microsoft\ASP.NET\4.0.30319.0"

            Dim KeyName As String = "DllFullPath"

            ' Open the reg key of ASP.NET 4.0
            Using installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey(const_Installed_Key)

                If (installed_key Is Nothing) Then
                    Return False
                End If

                ' Make sure the specific value, DllFullPath,
                ' is present in this key.
                Dim KeyValue As Object = installed_key.GetValue(KeyName)

                ' It is present
                ' Return whether or not the file exists
                If (KeyValue IsNot Nothing) AndAlso (KeyValue.ToString().Length > 0) Then
                    ' With a path present, the result depends only on whether that file exists on
                    ' disk.
                    Return File.Exists(CStr(KeyValue))
                End If
            End Using

        Catch ex As System.Exception
            MsgBox("Error checking for ASP.NET prerequisites." & ex.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same shape as the ASP.NET 4.0 check: a missing key gives False, an empty or missing Release
    ''' value falls through to True, and any error, including a non-numeric value, shows a dialog
    ''' and gives False.
    ''' </summary>
    Public Shared Function IsNETFramework45Installed() As Boolean
        Try
            ' .NETFx adds a registry value to these locations in the registry
            Dim const_Installed_Key As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"

            Dim KeyName As String = "Release"

            Using installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey(const_Installed_Key)

                If (installed_key Is Nothing) Then
                    Return False
                End If

                ' Make sure the specific value, Release is present (>= 378389)
                ' in this key.
                Dim KeyValue As Object = installed_key.GetValue(KeyName)

                ' It is present
                ' Return whether or not the release is 4.5 or later
                If (KeyValue IsNot Nothing) AndAlso (KeyValue.ToString().Length > 0) Then
                    ' Compares against the fixed threshold 378389: a Release value of 378389 or
                    ' higher gives True, any lower one gives False.
                    Return CInt(KeyValue) >= 378389
                End If
            End Using
        Catch ex As System.Exception
            MsgBox("Error checking for .NET Framework prerequisites." & ex.ToString)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Writes a fixed block of text lines to whatever console is attached; Main calls it only for
    ''' the single /boss switch, between AttachConsole and FreeConsole.
    ''' </summary>
    Public Shared Sub WriteBoss()
        Console.WriteLine("")
        Console.WriteLine("")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@&%%%(, ..LOOK_AT_THE_FISH..,#%%%%&@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@&%##/*,.        .........................,*//#&@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@//,.                          ... ................,//#&@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@/,...                  ................................,/#&@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@**..                  ....,,,,,*****,,,,.......................,,/%@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@%*.                     ..,**/((((((((//////**,........................*(%%@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@#*.                      .,*//(##(((##((((((///*,........................,//%@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@%*.                         .,*((((((/////////(((///*,.........................../%@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@%**.                         ..,*/***********///////////*,.... .......................//%@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@%*..                          ..,*************////////////*,,..  ......................../%@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@/.                          .,***,,************/////////((((//*,..  ......................../%@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@#,                          .,//**,*************/////////((((///*,... ......................../%%@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@%**.                         ..*/*,,,*,,,,,*********////////((((((///*,,. ........................**#@@@@@@@@")
        Console.WriteLine("@@@@@@@@#,                           .,,/*,,,,,,,,,,,*******//////////((((((/////,. ........................../@@@@@@@")
        Console.WriteLine("@@@@@@@@/.                           .,,**,,,,,,,,,,,,*******//////////(((((/////*. ..........................*#@@@@@@")
        Console.WriteLine("@@@@@@%*.                            .***,,,,,,,,,,,,,,******/////////////////////,.  .........................*#@@@@@")
        Console.WriteLine("@@@@##,                              .***,,,,,,,,,,,,,,******/////////((((((//////,.  ..........................*##@@@")
        Console.WriteLine("@@@@//.                              .***,,,,,,,,,****/(((/////////(((######(/////,.  ..........................,//@@@")
        Console.WriteLine("@@@/..                               .,,*,,,,,,,,/((##%%%%#(///*/((##%%#####%#////*.  ...........................,,/@@")
        Console.WriteLine("@@#,                                 .,,,,,,,,,,*///(#%%%%%#/***/(#%%%&&%%%#((////,.  .............................,/@")
        Console.WriteLine("@@/.                                 .,,,,,,,,,,*///(#%%%%%(/***/((%%%%%%%%##((///,.  ..............................*@")
        Console.WriteLine("@#,                                  .,,*,,,,,,*******/(((/*****/((((###(((((((////,................................,/")
        Console.WriteLine("@,                                  ,///*,,,,,,,,,*********,,,,*/((((((((((((/////#(**...............................*")
        Console.WriteLine("@,                                  *(//,,,,,,,,,,,,****//**,,,**/((((((((((//////##**...............................*")
        Console.WriteLine(",.                                  ,///**,,,,,,,,,,,*/(((/*****//((((###(((//////((,,................................")
        Console.WriteLine("                                    .*////*,,,,,,,,,*/#(////////(##########(((////(/,,................................")
        Console.WriteLine("                                    .,**/*,,,,,,,,**/(((//***//((((########((((///(/,,................................")
        Console.WriteLine("                                     .,,,,,,,,,,****////****///((((((((####((((((/(/,,................................")
        Console.WriteLine("                                      ..,**,,,,,*****/(####(////(((##%%%#(((((((((/*.................................,")
        Console.WriteLine("                                      ..,,,,,,,,*****/(((((/***///(((####((((((((/*..................................,")
        Console.WriteLine("                                           .,,,,,**************////((((((((((((//,  .................................,")
        Console.WriteLine("                                           .,,,,,**************////((((((((((((**.  ................................,,")
        Console.WriteLine("                                           .,,,,,****,,,*******////(((((((((((*..  .................................,,")
        Console.WriteLine("                                            ..,********,,,,****////(((((((((/,.    .................................,,")
        Console.WriteLine("                                           .,,,,***************////(((((((((*.      .............................,,.,,")
        Console.WriteLine(",.                                        ,(//,,*****//***///((((((###(((((/.       ................................,.")
        Console.WriteLine("@.                                       .,*//*,,*****///////((((####((((//*.       ................................,,")
        Console.WriteLine("@.                                       .,***********///////((((((((((((//,        ................................,,")
        Console.WriteLine("@@.                                     .*******//****/////////((((((((/(//*.         .............................., ")
        Console.WriteLine("@@ .                                  ..,*********//((////(((////((((((((((%%/,       .............................,,@")
        Console.WriteLine("@@@.                                ..,,************/((((((((((///(((((((((%%#/,,   ...............................,,@")
        Console.WriteLine("@@@ ..                          ...,*/((##/***********/(###((((((((((((((##&&%###/,.     ........................,,.@@")
        Console.WriteLine("@@@@  .                       .,***//////(#(//*******//////(#(((#####((((%%&&%#####(//**,,......................,..@@@")
        Console.WriteLine("@@@@@@.                    ..,**////((////((///*******//////(((((((((((((%%&&%########(((/**,,..................,  @@@")
        Console.WriteLine("@@@@@@@.               .*/((((///////(///////////////*****/////((((##((((##&&%%%%%##(((((###(((/**,............. @@@@@")
        Console.WriteLine("@@@@@@@@           .,//(((((((((((((((((///(/////((((/*****(%&&&%((((##((##%&&%#######((((##(((####(*,,.......,@@@@@@@")
        Console.WriteLine("@@@@@@@@          .,/(((((((((((((((((((((((((((((((((/***/%@@@@&%#((##((##%%%%##(######(####((#####(//,.....,.@@@@@@@")
        Console.WriteLine("@@@@@@@@@@     .,,//(((((((((((((((((((((##(((((((((((((((#&@&&&&&&%%##((((######(/(((##(#%%%#((###%###(/,...@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@  ,/////////((((((((((((#####(######((((#(((##%%%%%&&&&&&%%#(((#%####((////(#%%%%#((####%%%##(.@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@ *///*//////(((((((((((####%##(#####((((#((###%###%%%&&&%%%#((#%#####((////##%%%#((####%%%###@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@,//////////////((((((((((#%%%##((####((((########%%%%%%%&%###%%#((##%##(((###%%#(#####%%(@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@**/////////////((((((((((#%%%%#(((##((((((#######%%%%%&&%###%%#((##%##((((##%%####(#%##@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@*/////////////(((((((#((#%%%%#(((((((((((#######%%%%%%%%##%#((((///(((###%%#####(@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@**//////////(((((((((#####%%%##((((###((((######%%%#%%%#%#(((////(##(##%%#(//@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@**//////////(((((((######%%%%#((#####((((######%%#%%%#%#(((//(((##(##%%((@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@//////(///((((((#######%&&%#(((((####(((#####%%####%%##(((((######%@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@/(##(((((((########%%&((((((#####(###%%%%%##%%%%#((##@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@//(#(((((##########&&%#(((((######((##%%%%%#%&&((##@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
        Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@((((##%%%%%###%%&%%%##############%%%%#(%@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@")
    End Sub


End Class
