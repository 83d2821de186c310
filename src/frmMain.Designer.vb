<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picFlexyGo = New System.Windows.Forms.PictureBox()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.tblFields = New System.Windows.Forms.TableLayoutPanel()
        Me.txtServiceName = New System.Windows.Forms.TextBox()
        Me.txtApplicationName = New System.Windows.Forms.TextBox()
        Me.txtSrvPackageURL = New System.Windows.Forms.TextBox()
        Me.txtAppPackageURL = New System.Windows.Forms.TextBox()
        Me.txtProjectName = New System.Windows.Forms.TextBox()
        Me.txtAdminPassword = New System.Windows.Forms.TextBox()
        Me.txtSite = New System.Windows.Forms.TextBox()
        Me.txtVirtualPath = New System.Windows.Forms.TextBox()
        Me.txtPhisicalPath = New System.Windows.Forms.TextBox()
        Me.txtServicePath = New System.Windows.Forms.TextBox()
        Me.txtConfDB = New System.Windows.Forms.TextBox()
        Me.txtConfDBuser = New System.Windows.Forms.TextBox()
        Me.txtConfDBpassword = New System.Windows.Forms.TextBox()
        Me.txtConfDBHost = New System.Windows.Forms.TextBox()
        Me.txtDataDB = New System.Windows.Forms.TextBox()
        Me.txtDataDBuser = New System.Windows.Forms.TextBox()
        Me.txtDataDBpassword = New System.Windows.Forms.TextBox()
        Me.txtDataDBHost = New System.Windows.Forms.TextBox()
        Me.txtErpDB = New System.Windows.Forms.TextBox()
        Me.txtErpDBuser = New System.Windows.Forms.TextBox()
        Me.txtErpDBpassword = New System.Windows.Forms.TextBox()
        Me.txtErpDBHost = New System.Windows.Forms.TextBox()
        Me.txtMailAdmin = New System.Windows.Forms.TextBox()
        Me.txtMailHost = New System.Windows.Forms.TextBox()
        Me.txtMailUser = New System.Windows.Forms.TextBox()
        Me.txtMailPass = New System.Windows.Forms.TextBox()
        Me.txtMailPort = New System.Windows.Forms.TextBox()
        Me.chkMailSSL = New System.Windows.Forms.CheckBox()
        Me.chkDBCreate = New System.Windows.Forms.CheckBox()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        CType(Me.picFlexyGo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picFlexyGo
        '
        Me.picFlexyGo.Location = New System.Drawing.Point(12, 12)
        Me.picFlexyGo.Name = "picFlexyGo"
        Me.picFlexyGo.Size = New System.Drawing.Size(200, 60)
        Me.picFlexyGo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        '
        'lblWelcome
        '
        Me.lblWelcome.AutoSize = True
        Me.lblWelcome.Font = New System.Drawing.Font(Me.Font.FontFamily, 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblWelcome.Location = New System.Drawing.Point(12, 80)
        Me.lblWelcome.Name = "lblWelcome"
        '
        'tblFields: one row for each value, its caption and its input
        '
        Me.tblFields.AutoScroll = True
        Me.tblFields.ColumnCount = 2
        Me.tblFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.tblFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblFields.Location = New System.Drawing.Point(12, 112)
        Me.tblFields.Name = "tblFields"
        Me.tblFields.Size = New System.Drawing.Size(536, 440)
        Me.AddField("Service name", Me.txtServiceName)
        Me.AddField("Application package", Me.txtApplicationName)
        Me.AddField("Service feed", Me.txtSrvPackageURL)
        Me.AddField("Application feed", Me.txtAppPackageURL)
        Me.AddField("Project name", Me.txtProjectName)
        Me.txtAdminPassword.UseSystemPasswordChar = True
        Me.AddField("Admin password", Me.txtAdminPassword)
        Me.txtSite.Text = "Default Web Site"
        Me.AddField("IIS site", Me.txtSite)
        Me.AddField("IIS virtual path", Me.txtVirtualPath)
        Me.AddField("Project physical path", Me.txtPhisicalPath)
        Me.txtServicePath.Text = "C:\Program Files (x86)\FlexyGoService"
        Me.AddField("Service physical path", Me.txtServicePath)
        Me.AddField("Settings database", Me.txtConfDB)
        Me.AddField("Settings database user", Me.txtConfDBuser)
        Me.txtConfDBpassword.UseSystemPasswordChar = True
        Me.AddField("Settings database password", Me.txtConfDBpassword)
        Me.AddField("Settings database instance", Me.txtConfDBHost)
        Me.AddField("Maindata database", Me.txtDataDB)
        Me.AddField("Maindata database user", Me.txtDataDBuser)
        Me.txtDataDBpassword.UseSystemPasswordChar = True
        Me.AddField("Maindata database password", Me.txtDataDBpassword)
        Me.AddField("Maindata database instance", Me.txtDataDBHost)
        Me.AddField("ERP database", Me.txtErpDB)
        Me.AddField("ERP database user", Me.txtErpDBuser)
        Me.txtErpDBpassword.UseSystemPasswordChar = True
        Me.AddField("ERP database password", Me.txtErpDBpassword)
        Me.AddField("ERP database instance", Me.txtErpDBHost)
        Me.AddField("Admin mail", Me.txtMailAdmin)
        Me.AddField("Mail SMTP host", Me.txtMailHost)
        Me.AddField("Mail user", Me.txtMailUser)
        Me.txtMailPass.UseSystemPasswordChar = True
        Me.AddField("Mail password", Me.txtMailPass)
        Me.AddField("Mail port", Me.txtMailPort)
        Me.AddField("Mail SSL", Me.chkMailSSL)
        '
        'chkDBCreate
        '
        Me.chkDBCreate.AutoSize = True
        Me.chkDBCreate.Location = New System.Drawing.Point(12, 562)
        Me.chkDBCreate.Name = "chkDBCreate"
        Me.chkDBCreate.Text = "Create the maindata database"
        '
        'btnInstall
        '
        Me.btnInstall.Location = New System.Drawing.Point(448, 558)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(100, 28)
        Me.btnInstall.Text = "Install"
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 596)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(536, 40)
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(560, 646)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.picFlexyGo, Me.lblWelcome, Me.tblFields, Me.chkDBCreate, Me.btnInstall, Me.lblStatus})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FlexyGo Installer"
        CType(Me.picFlexyGo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private Sub AddField(caption As String, input As System.Windows.Forms.Control)
        input.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblFields.Controls.Add(New System.Windows.Forms.Label With {.Text = caption, .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left})
        Me.tblFields.Controls.Add(input)
    End Sub

    Friend WithEvents picFlexyGo As System.Windows.Forms.PictureBox
    Friend WithEvents lblWelcome As System.Windows.Forms.Label
    Friend WithEvents tblFields As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtServiceName As System.Windows.Forms.TextBox
    Friend WithEvents txtApplicationName As System.Windows.Forms.TextBox
    Friend WithEvents txtSrvPackageURL As System.Windows.Forms.TextBox
    Friend WithEvents txtAppPackageURL As System.Windows.Forms.TextBox
    Friend WithEvents txtProjectName As System.Windows.Forms.TextBox
    Friend WithEvents txtAdminPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtSite As System.Windows.Forms.TextBox
    Friend WithEvents txtVirtualPath As System.Windows.Forms.TextBox
    Friend WithEvents txtPhisicalPath As System.Windows.Forms.TextBox
    Friend WithEvents txtServicePath As System.Windows.Forms.TextBox
    Friend WithEvents txtConfDB As System.Windows.Forms.TextBox
    Friend WithEvents txtConfDBuser As System.Windows.Forms.TextBox
    Friend WithEvents txtConfDBpassword As System.Windows.Forms.TextBox
    Friend WithEvents txtConfDBHost As System.Windows.Forms.TextBox
    Friend WithEvents txtDataDB As System.Windows.Forms.TextBox
    Friend WithEvents txtDataDBuser As System.Windows.Forms.TextBox
    Friend WithEvents txtDataDBpassword As System.Windows.Forms.TextBox
    Friend WithEvents txtDataDBHost As System.Windows.Forms.TextBox
    Friend WithEvents txtErpDB As System.Windows.Forms.TextBox
    Friend WithEvents txtErpDBuser As System.Windows.Forms.TextBox
    Friend WithEvents txtErpDBpassword As System.Windows.Forms.TextBox
    Friend WithEvents txtErpDBHost As System.Windows.Forms.TextBox
    Friend WithEvents txtMailAdmin As System.Windows.Forms.TextBox
    Friend WithEvents txtMailHost As System.Windows.Forms.TextBox
    Friend WithEvents txtMailUser As System.Windows.Forms.TextBox
    Friend WithEvents txtMailPass As System.Windows.Forms.TextBox
    Friend WithEvents txtMailPort As System.Windows.Forms.TextBox
    Friend WithEvents chkMailSSL As System.Windows.Forms.CheckBox
    Friend WithEvents chkDBCreate As System.Windows.Forms.CheckBox
    Friend WithEvents btnInstall As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
