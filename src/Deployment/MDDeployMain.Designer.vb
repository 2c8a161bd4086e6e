Namespace Deployment
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDDeployMain
    Inherits UI.Windows.Forms.StandardForm

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDDeployMain))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtPackagePassword = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmdPackage = New System.Windows.Forms.Button()
        Me.txtPackage = New System.Windows.Forms.TextBox()
        Me.brwPackage = New System.Windows.Forms.OpenFileDialog()
        Me.grpLogin = New System.Windows.Forms.GroupBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.opgSQL = New System.Windows.Forms.RadioButton()
        Me.opgWindows = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cboSQLServer = New System.Windows.Forms.ComboBox()
        Me.grpDeploy = New System.Windows.Forms.GroupBox()
        Me.txtReview = New System.Windows.Forms.TextBox()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.cmdSelectNone = New System.Windows.Forms.Button()
        Me.cmdSelectAll = New System.Windows.Forms.Button()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.txtDeployDesc = New System.Windows.Forms.TextBox()
        Me.lstDeploy = New System.Windows.Forms.ListView()
        Me.colName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colMerge = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.GradientFormHeader1 = New VelmeNex.ZennoRia.UI.Windows.Forms.GradientFormHeader(Me.components)
        Me.MyWaitWindow = New VelmeNex.ZennoRia.Messaging.WaitWindow(Me.components)
        Me.sqlWorker = New System.ComponentModel.BackgroundWorker()
        Me.pmPanels = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManager()
        Me.pnlMdPkgPath = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.opgDataOnly = New VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton()
        Me.opgStandard = New VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton()
        Me.opgSprocs = New VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton()
        Me.pnlSelectedOptions = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage()
        Me.pnlDeployData = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage()
        Me.pnlDatabaseNames = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.colProfileName = CType(New System.Windows.Forms.DataGridViewTextBoxColumn(), System.Windows.Forms.DataGridViewTextBoxColumn)
        Me.colServerName = CType(New System.Windows.Forms.DataGridViewTextBoxColumn(), System.Windows.Forms.DataGridViewTextBoxColumn)
        Me.pnlSqlSettings = New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage()
        Me.chkSkipPreDeployment = New VelmeNex.ZennoRia.UI.Windows.Forms.CheckBox()
        Me.chkSkipPostDeployment = New VelmeNex.ZennoRia.UI.Windows.Forms.CheckBox()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grpLogin.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.grpDeploy.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        CType(Me.pmPanels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pmPanels.SuspendLayout()
        Me.pnlMdPkgPath.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.pnlSelectedOptions.SuspendLayout()
        Me.pnlDeployData.SuspendLayout()
        Me.pnlDatabaseNames.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSqlSettings.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 304)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(505, 7)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(433, 322)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdBack
        '
        Me.cmdBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBack.Location = New System.Drawing.Point(275, 322)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(66, 23)
        Me.cmdBack.TabIndex = 3
        Me.cmdBack.Text = "< Back"
        Me.cmdBack.Visible = False
        '
        'cmdNext
        '
        Me.cmdNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNext.Location = New System.Drawing.Point(346, 322)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(66, 23)
        Me.cmdNext.TabIndex = 4
        Me.cmdNext.Text = "Next >"
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.txtPackagePassword)
        Me.GroupBox3.Location = New System.Drawing.Point(4, 69)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(505, 59)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Package Password"
        '
        'txtPackagePassword
        '
        Me.txtPackagePassword.Location = New System.Drawing.Point(13, 24)
        Me.txtPackagePassword.MaxLength = 25
        Me.txtPackagePassword.Name = "txtPackagePassword"
        Me.txtPackagePassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPackagePassword.Size = New System.Drawing.Size(200, 20)
        Me.txtPackagePassword.TabIndex = 1
        Me.txtPackagePassword.UseSystemPasswordChar = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.cmdPackage)
        Me.GroupBox2.Controls.Add(Me.txtPackage)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(505, 59)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Meta-Data Package"
        '
        'cmdPackage
        '
        Me.cmdPackage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPackage.Location = New System.Drawing.Point(469, 23)
        Me.cmdPackage.Name = "cmdPackage"
        Me.cmdPackage.Size = New System.Drawing.Size(24, 22)
        Me.cmdPackage.TabIndex = 1
        Me.cmdPackage.Text = "..."
        '
        'txtPackage
        '
        Me.txtPackage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPackage.Location = New System.Drawing.Point(13, 24)
        Me.txtPackage.Name = "txtPackage"
        Me.txtPackage.Size = New System.Drawing.Size(446, 20)
        Me.txtPackage.TabIndex = 0
        '
        'brwPackage
        '
        Me.brwPackage.Filter = "Meta-Data Package|*.pkg"
        Me.brwPackage.Title = "Select a Meta-Data Deployment Package"
        '
        'grpLogin
        '
        Me.grpLogin.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpLogin.Controls.Add(Me.txtPassword)
        Me.grpLogin.Controls.Add(Me.txtUsername)
        Me.grpLogin.Controls.Add(Me.Label3)
        Me.grpLogin.Controls.Add(Me.Label2)
        Me.grpLogin.Location = New System.Drawing.Point(4, 137)
        Me.grpLogin.Name = "grpLogin"
        Me.grpLogin.Size = New System.Drawing.Size(505, 74)
        Me.grpLogin.TabIndex = 3
        Me.grpLogin.TabStop = False
        Me.grpLogin.Text = "Login Information"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(77, 45)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword.Size = New System.Drawing.Size(178, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(77, 20)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(178, 20)
        Me.txtUsername.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Password:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "User name:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox5
        '
        Me.GroupBox5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox5.Controls.Add(Me.opgSQL)
        Me.GroupBox5.Controls.Add(Me.opgWindows)
        Me.GroupBox5.Location = New System.Drawing.Point(4, 67)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(505, 65)
        Me.GroupBox5.TabIndex = 2
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Authentication Type"
        '
        'opgSQL
        '
        Me.opgSQL.AutoSize = True
        Me.opgSQL.Location = New System.Drawing.Point(13, 40)
        Me.opgSQL.Name = "opgSQL"
        Me.opgSQL.Size = New System.Drawing.Size(121, 17)
        Me.opgSQL.TabIndex = 1
        Me.opgSQL.Text = "SQL Server Security"
        '
        'opgWindows
        '
        Me.opgWindows.AutoSize = True
        Me.opgWindows.Checked = True
        Me.opgWindows.Location = New System.Drawing.Point(13, 17)
        Me.opgWindows.Name = "opgWindows"
        Me.opgWindows.Size = New System.Drawing.Size(161, 17)
        Me.opgWindows.TabIndex = 0
        Me.opgWindows.TabStop = True
        Me.opgWindows.Text = "Windows Integrated Security"
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.cboSQLServer)
        Me.GroupBox4.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(505, 59)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Select SQL Server"
        '
        'cboSQLServer
        '
        Me.cboSQLServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSQLServer.FormattingEnabled = True
        Me.cboSQLServer.Location = New System.Drawing.Point(13, 23)
        Me.cboSQLServer.Name = "cboSQLServer"
        Me.cboSQLServer.Size = New System.Drawing.Size(479, 21)
        Me.cboSQLServer.TabIndex = 0
        '
        'grpDeploy
        '
        Me.grpDeploy.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpDeploy.Controls.Add(Me.txtReview)
        Me.grpDeploy.Location = New System.Drawing.Point(4, 4)
        Me.grpDeploy.Name = "grpDeploy"
        Me.grpDeploy.Size = New System.Drawing.Size(505, 237)
        Me.grpDeploy.TabIndex = 2
        Me.grpDeploy.TabStop = False
        Me.grpDeploy.Text = "Selected Options"
        '
        'txtReview
        '
        Me.txtReview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtReview.Location = New System.Drawing.Point(9, 17)
        Me.txtReview.Multiline = True
        Me.txtReview.Name = "txtReview"
        Me.txtReview.ReadOnly = True
        Me.txtReview.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtReview.Size = New System.Drawing.Size(487, 211)
        Me.txtReview.TabIndex = 0
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "check.ico")
        Me.imgIcons.Images.SetKeyName(1, "warning.ico")
        Me.imgIcons.Images.SetKeyName(2, "error.ico")
        Me.imgIcons.Images.SetKeyName(3, "check2.ico")
        Me.imgIcons.Images.SetKeyName(4, "table_sql_check.ico")
        Me.imgIcons.Images.SetKeyName(5, "table_sql_delete.ico")
        Me.imgIcons.Images.SetKeyName(6, "data_error.ico")
        Me.imgIcons.Images.SetKeyName(7, "data_ok.ico")
        Me.imgIcons.Images.SetKeyName(8, "data_warning.ico")
        Me.imgIcons.Images.SetKeyName(9, "element_ok.ico")
        Me.imgIcons.Images.SetKeyName(10, "element_delete.ico")
        Me.imgIcons.Images.SetKeyName(11, "cube_green.ico")
        '
        'GroupBox6
        '
        Me.GroupBox6.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox6.Controls.Add(Me.cmdSelectNone)
        Me.GroupBox6.Controls.Add(Me.cmdSelectAll)
        Me.GroupBox6.Controls.Add(Me.GroupBox7)
        Me.GroupBox6.Controls.Add(Me.lstDeploy)
        Me.GroupBox6.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(505, 238)
        Me.GroupBox6.TabIndex = 2
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Deployment Data"
        '
        'cmdSelectNone
        '
        Me.cmdSelectNone.Location = New System.Drawing.Point(419, 48)
        Me.cmdSelectNone.Name = "cmdSelectNone"
        Me.cmdSelectNone.Size = New System.Drawing.Size(76, 23)
        Me.cmdSelectNone.TabIndex = 3
        Me.cmdSelectNone.Text = "Select None"
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Location = New System.Drawing.Point(419, 18)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(76, 23)
        Me.cmdSelectAll.TabIndex = 2
        Me.cmdSelectAll.Text = "Select All"
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.txtDeployDesc)
        Me.GroupBox7.Location = New System.Drawing.Point(9, 156)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(398, 76)
        Me.GroupBox7.TabIndex = 1
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Description"
        '
        'txtDeployDesc
        '
        Me.txtDeployDesc.BackColor = System.Drawing.SystemColors.Control
        Me.txtDeployDesc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDeployDesc.Location = New System.Drawing.Point(6, 15)
        Me.txtDeployDesc.Multiline = True
        Me.txtDeployDesc.Name = "txtDeployDesc"
        Me.txtDeployDesc.ReadOnly = True
        Me.txtDeployDesc.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDeployDesc.Size = New System.Drawing.Size(386, 55)
        Me.txtDeployDesc.TabIndex = 0
        '
        'lstDeploy
        '
        Me.lstDeploy.CheckBoxes = True
        Me.lstDeploy.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colMerge})
        Me.lstDeploy.FullRowSelect = True
        Me.lstDeploy.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstDeploy.Location = New System.Drawing.Point(9, 18)
        Me.lstDeploy.Name = "lstDeploy"
        Me.lstDeploy.Size = New System.Drawing.Size(398, 131)
        Me.lstDeploy.SmallImageList = Me.imgIcons
        Me.lstDeploy.TabIndex = 0
        Me.lstDeploy.UseCompatibleStateImageBehavior = False
        Me.lstDeploy.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Data Package"
        Me.colName.Width = 270
        '
        'colMerge
        '
        Me.colMerge.Text = "Merge Type"
        Me.colMerge.Width = 100
        '
        'GradientFormHeader1
        '
        Me.GradientFormHeader1.DetailText = "Follow the on-screen instructions to deploy package to an SQL server."
        Me.GradientFormHeader1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GradientFormHeader1.HeaderImage = CType(resources.GetObject("GradientFormHeader1.HeaderImage"), System.Drawing.Image)
        Me.GradientFormHeader1.Location = New System.Drawing.Point(0, 0)
        Me.GradientFormHeader1.Margin = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.GradientFormHeader1.Name = "GradientFormHeader1"
        Me.GradientFormHeader1.ParentContainer = Me
        Me.GradientFormHeader1.PropertyToLocalize = "Title"
        Me.GradientFormHeader1.Size = New System.Drawing.Size(520, 60)
        Me.GradientFormHeader1.TabIndex = 10
        Me.GradientFormHeader1.TabStop = False
        Me.GradientFormHeader1.Title = "Database Deployment Wizard"
        '
        'MyWaitWindow
        '
        Me.MyWaitWindow.AutoSizeForm = True
        Me.MyWaitWindow.DisplayTitle = True
        Me.MyWaitWindow.Message = ""
        Me.MyWaitWindow.MessageFont = New System.Drawing.Font("Arial", 9.0!)
        Me.MyWaitWindow.ShowInScreen = False
        Me.MyWaitWindow.SynchronizingObject = Me
        Me.MyWaitWindow.Title = ""
        Me.MyWaitWindow.TitleFont = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.MyWaitWindow.WaitWindowLocation = VelmeNex.ZennoRia.Messaging.MessagingCardinalPosition.MiddleCenter
        '
        'sqlWorker
        '
        Me.sqlWorker.WorkerReportsProgress = True
        Me.sqlWorker.WorkerSupportsCancellation = True
        '
        'pmPanels
        '
        Me.pmPanels.Controls.Add(Me.pnlMdPkgPath)
        Me.pmPanels.Controls.Add(Me.pnlDeployData)
        Me.pmPanels.Controls.Add(Me.pnlSelectedOptions)
        Me.pmPanels.Controls.Add(Me.pnlDatabaseNames)
        Me.pmPanels.Controls.Add(Me.pnlSqlSettings)
        Me.pmPanels.Location = New System.Drawing.Point(1, 61)
        Me.pmPanels.Name = "pmPanels"
        Me.pmPanels.PageCollection.AddRange(New VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage() {Me.pnlSqlSettings, Me.pnlDatabaseNames, Me.pnlMdPkgPath, Me.pnlDeployData, Me.pnlSelectedOptions})
        Me.pmPanels.ParentContainer = Me
        Me.pmPanels.ShowPageNumbersInDesigner = True
        Me.pmPanels.Size = New System.Drawing.Size(513, 244)
        Me.pmPanels.TabIndex = 11
        '
        'pnlMdPkgPath
        '
        Me.pnlMdPkgPath.Controls.Add(Me.GroupBox10)
        Me.pnlMdPkgPath.Controls.Add(Me.GroupBox9)
        Me.pnlMdPkgPath.Controls.Add(Me.GroupBox3)
        Me.pnlMdPkgPath.Controls.Add(Me.GroupBox2)
        Me.pnlMdPkgPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMdPkgPath.Location = New System.Drawing.Point(0, 0)
        Me.pnlMdPkgPath.Name = "pnlMdPkgPath"
        Me.pnlMdPkgPath.PageDescription = "Meta-Data Package Path & Password"
        Me.pnlMdPkgPath.Size = New System.Drawing.Size(513, 244)
        Me.pnlMdPkgPath.TabIndex = 0
        Me.pnlMdPkgPath.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.None
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.opgDataOnly)
        Me.GroupBox9.Controls.Add(Me.opgStandard)
        Me.GroupBox9.Controls.Add(Me.opgSprocs)
        Me.GroupBox9.Location = New System.Drawing.Point(4, 134)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(300, 96)
        Me.GroupBox9.TabIndex = 2
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Deployment Options"
        '
        'opgDataOnly
        '
        Me.opgDataOnly.AutoSize = True
        Me.opgDataOnly.Location = New System.Drawing.Point(13, 68)
        Me.opgDataOnly.MyValue = 0
        Me.opgDataOnly.MyValueInitialized = False
        Me.opgDataOnly.Name = "opgDataOnly"
        Me.opgDataOnly.ParentContainer = Me
        Me.opgDataOnly.Size = New System.Drawing.Size(108, 17)
        Me.opgDataOnly.TabIndex = 3
        Me.opgDataOnly.Text = "Deploy Data Only"
        '
        'opgStandard
        '
        Me.opgStandard.AutoSize = True
        Me.opgStandard.Checked = True
        Me.opgStandard.Location = New System.Drawing.Point(13, 22)
        Me.opgStandard.MyValue = 0
        Me.opgStandard.MyValueInitialized = False
        Me.opgStandard.Name = "opgStandard"
        Me.opgStandard.ParentContainer = Me
        Me.opgStandard.Size = New System.Drawing.Size(127, 17)
        Me.opgStandard.TabIndex = 2
        Me.opgStandard.TabStop = True
        Me.opgStandard.Text = "Standard Deployment"
        '
        'opgSprocs
        '
        Me.opgSprocs.AutoSize = True
        Me.opgSprocs.Location = New System.Drawing.Point(13, 45)
        Me.opgSprocs.MyValue = 0
        Me.opgSprocs.MyValueInitialized = False
        Me.opgSprocs.Name = "opgSprocs"
        Me.opgSprocs.ParentContainer = Me
        Me.opgSprocs.Size = New System.Drawing.Size(261, 17)
        Me.opgSprocs.TabIndex = 1
        Me.opgSprocs.Text = "Deploy Stored Procedures, Views, and UDFs Only"
        '
        'pnlSelectedOptions
        '
        Me.pnlSelectedOptions.Controls.Add(Me.grpDeploy)
        Me.pnlSelectedOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSelectedOptions.Location = New System.Drawing.Point(0, 0)
        Me.pnlSelectedOptions.Name = "pnlSelectedOptions"
        Me.pnlSelectedOptions.PageDescription = "Selected Options"
        Me.pnlSelectedOptions.Size = New System.Drawing.Size(513, 244)
        Me.pnlSelectedOptions.TabIndex = 0
        Me.pnlSelectedOptions.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.None
        '
        'pnlDeployData
        '
        Me.pnlDeployData.Controls.Add(Me.GroupBox6)
        Me.pnlDeployData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDeployData.Location = New System.Drawing.Point(0, 0)
        Me.pnlDeployData.Name = "pnlDeployData"
        Me.pnlDeployData.PageDescription = "Deployment Data Package Selection"
        Me.pnlDeployData.Size = New System.Drawing.Size(513, 244)
        Me.pnlDeployData.TabIndex = 0
        Me.pnlDeployData.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.None
        '
        'pnlDatabaseNames
        '
        Me.pnlDatabaseNames.Controls.Add(Me.GroupBox8)
        Me.pnlDatabaseNames.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDatabaseNames.Location = New System.Drawing.Point(0, 0)
        Me.pnlDatabaseNames.Name = "pnlDatabaseNames"
        Me.pnlDatabaseNames.PageDescription = "Database Target Names"
        Me.pnlDatabaseNames.Size = New System.Drawing.Size(513, 244)
        Me.pnlDatabaseNames.TabIndex = 0
        Me.pnlDatabaseNames.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.None
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.DataGridView1)
        Me.GroupBox8.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(507, 237)
        Me.GroupBox8.TabIndex = 0
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Database Target Names"
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colProfileName, Me.colServerName})
        Me.DataGridView1.Location = New System.Drawing.Point(7, 19)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(494, 211)
        Me.DataGridView1.TabIndex = 0
        '
        'colProfileName
        '
        Me.colProfileName.HeaderText = "Database Name in Profile"
        Me.colProfileName.Name = "colProfileName"
        Me.colProfileName.ReadOnly = True
        Me.colProfileName.Width = 210
        '
        'colServerName
        '
        Me.colServerName.HeaderText = "Database Name on Server"
        Me.colServerName.Name = "colServerName"
        Me.colServerName.Width = 210
        '
        'pnlSqlSettings
        '
        Me.pnlSqlSettings.Controls.Add(Me.grpLogin)
        Me.pnlSqlSettings.Controls.Add(Me.GroupBox4)
        Me.pnlSqlSettings.Controls.Add(Me.GroupBox5)
        Me.pnlSqlSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSqlSettings.Location = New System.Drawing.Point(0, 0)
        Me.pnlSqlSettings.Name = "pnlSqlSettings"
        Me.pnlSqlSettings.PageDescription = "SQL Server Settings"
        Me.pnlSqlSettings.Size = New System.Drawing.Size(513, 244)
        Me.pnlSqlSettings.TabIndex = 0
        Me.pnlSqlSettings.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.None
        '
        'chkSkipPreDeployment
        '
        Me.chkSkipPreDeployment.BusinessObjectEvaluated = True
        Me.chkSkipPreDeployment.Location = New System.Drawing.Point(13, 15)
        Me.chkSkipPreDeployment.Name = "chkSkipPreDeployment"
        Me.chkSkipPreDeployment.ParentContainer = Me
        Me.chkSkipPreDeployment.Size = New System.Drawing.Size(180, 24)
        Me.chkSkipPreDeployment.TabIndex = 4
        Me.chkSkipPreDeployment.Text = "Skip Pre-Deployment Scripts"
        '
        'chkSkipPostDeployment
        '
        Me.chkSkipPostDeployment.BusinessObjectEvaluated = True
        Me.chkSkipPostDeployment.Location = New System.Drawing.Point(13, 38)
        Me.chkSkipPostDeployment.Name = "chkSkipPostDeployment"
        Me.chkSkipPostDeployment.ParentContainer = Me
        Me.chkSkipPostDeployment.Size = New System.Drawing.Size(184, 24)
        Me.chkSkipPostDeployment.TabIndex = 5
        Me.chkSkipPostDeployment.Text = "Skip Post-Deployment Scripts"
        '
        'GroupBox10
        '
        Me.GroupBox10.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox10.Controls.Add(Me.chkSkipPostDeployment)
        Me.GroupBox10.Controls.Add(Me.chkSkipPreDeployment)
        Me.GroupBox10.Location = New System.Drawing.Point(310, 134)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(199, 96)
        Me.GroupBox10.TabIndex = 3
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Additional Flags"
        '
        'MDDeployMain
        '
        Me.AcceptButton = Me.cmdNext
        Me.ClientSize = New System.Drawing.Size(520, 359)
        Me.Controls.Add(Me.pmPanels)
        Me.Controls.Add(Me.GradientFormHeader1)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "MDDeployMain"
        Me.Text = Global.Microsoft.VisualBasic.ChrW(160) & "Database Deployment"
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grpLogin.ResumeLayout(False)
        Me.grpLogin.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.grpDeploy.ResumeLayout(False)
        Me.grpDeploy.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        CType(Me.pmPanels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pmPanels.ResumeLayout(False)
        Me.pnlMdPkgPath.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.pnlSelectedOptions.ResumeLayout(False)
        Me.pnlDeployData.ResumeLayout(False)
        Me.pnlDatabaseNames.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSqlSettings.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdPackage As System.Windows.Forms.Button
    Friend WithEvents txtPackage As System.Windows.Forms.TextBox
    Friend WithEvents brwPackage As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtPackagePassword As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cboSQLServer As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents opgWindows As System.Windows.Forms.RadioButton
    Friend WithEvents opgSQL As System.Windows.Forms.RadioButton
    Friend WithEvents grpLogin As System.Windows.Forms.GroupBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents grpDeploy As System.Windows.Forms.GroupBox
    Friend WithEvents txtReview As System.Windows.Forms.TextBox
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents lstDeploy As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMerge As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSelectNone As System.Windows.Forms.Button
    Friend WithEvents txtDeployDesc As System.Windows.Forms.TextBox
    Friend WithEvents GradientFormHeader1 As VelmeNex.ZennoRia.UI.Windows.Forms.GradientFormHeader
    Friend WithEvents MyWaitWindow As VelmeNex.ZennoRia.Messaging.WaitWindow
    Friend WithEvents sqlWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents pmPanels As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManager
    Friend WithEvents pnlMdPkgPath As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage
    Friend WithEvents pnlSqlSettings As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage
    Friend WithEvents pnlDeployData As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage
    Friend WithEvents pnlSelectedOptions As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage
    Friend WithEvents pnlDatabaseNames As VelmeNex.ZennoRia.UI.Windows.Forms.PanelManagerPage
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents colProfileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colServerName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents opgSprocs As VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton
    Friend WithEvents opgDataOnly As VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton
    Friend WithEvents opgStandard As VelmeNex.ZennoRia.UI.Windows.Forms.RadioButton
    Friend WithEvents chkSkipPostDeployment As VelmeNex.ZennoRia.UI.Windows.Forms.CheckBox
    Friend WithEvents chkSkipPreDeployment As VelmeNex.ZennoRia.UI.Windows.Forms.CheckBox
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox

End Class
End Namespace
