Namespace Deployment
Partial Class MDDeployProgress
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDDeployProgress))
        Me.lvStatus = New System.Windows.Forms.ListView()
        Me.colDetail = New System.Windows.Forms.ColumnHeader()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.tmStart = New System.Windows.Forms.Timer(Me.components)
        Me.prgOverall = New System.Windows.Forms.ProgressBar()
        Me.GradHeader = New VelmeNex.ZennoRia.UI.Windows.Forms.GradientFormHeader(Me.components)
        Me.tmStartData = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lvStatus
        '
        Me.lvStatus.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colDetail})
        Me.lvStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvStatus.FullRowSelect = True
        Me.lvStatus.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvStatus.Location = New System.Drawing.Point(0, 66)
        Me.lvStatus.MultiSelect = False
        Me.lvStatus.Name = "lvStatus"
        Me.lvStatus.Size = New System.Drawing.Size(739, 504)
        Me.lvStatus.SmallImageList = Me.imgIcons
        Me.lvStatus.TabIndex = 1
        Me.lvStatus.UseCompatibleStateImageBehavior = False
        Me.lvStatus.View = System.Windows.Forms.View.Details
        '
        'colDetail
        '
        Me.colDetail.Text = ""
        Me.colDetail.Width = 710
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
        Me.imgIcons.Images.SetKeyName(11, "index_preferences.ico")
        Me.imgIcons.Images.SetKeyName(12, "index_ok.ico")
        Me.imgIcons.Images.SetKeyName(13, "index_delete.ico")
        Me.imgIcons.Images.SetKeyName(14, "find.ico")
        Me.imgIcons.Images.SetKeyName(15, "book_ok_16.ico")
        Me.imgIcons.Images.SetKeyName(16, "document_ok_16.ico")
        Me.imgIcons.Images.SetKeyName(17, "cubes_green.ico")
        Me.imgIcons.Images.SetKeyName(18, "cube_green.ico")
        Me.imgIcons.Images.SetKeyName(19, "script.png")
        Me.imgIcons.Images.SetKeyName(20, "trigger")
        '
        'tmStart
        '
        Me.tmStart.Interval = 500
        '
        'prgOverall
        '
        Me.prgOverall.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgOverall.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.prgOverall.Location = New System.Drawing.Point(63, 31)
        Me.prgOverall.Name = "prgOverall"
        Me.prgOverall.Size = New System.Drawing.Size(664, 23)
        Me.prgOverall.Step = 1
        Me.prgOverall.TabIndex = 3
        '
        'GradHeader
        '
        Me.GradHeader.DetailText = ""
        Me.GradHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.GradHeader.HeaderImage = CType(resources.GetObject("GradHeader.HeaderImage"), System.Drawing.Image)
        Me.GradHeader.Location = New System.Drawing.Point(0, 0)
        Me.GradHeader.Name = "GradHeader"
        Me.GradHeader.ParentContainer = Nothing
        Me.GradHeader.PropertyToLocalize = "Title"
        Me.GradHeader.Size = New System.Drawing.Size(739, 66)
        Me.GradHeader.TabIndex = 5
        Me.GradHeader.TabStop = False
        Me.GradHeader.Title = "Idle..."
        Me.GradHeader.TitleYOffset = 0
        '
        'tmStartData
        '
        Me.tmStartData.Interval = 2000
        '
        'MDDeployProgress
        '
        Me.ClientSize = New System.Drawing.Size(739, 570)
        Me.Controls.Add(Me.lvStatus)
        Me.Controls.Add(Me.prgOverall)
        Me.Controls.Add(Me.GradHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "MDDeployProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Deployment Progress..."
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvStatus As System.Windows.Forms.ListView
    Friend WithEvents colDetail As System.Windows.Forms.ColumnHeader
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents tmStart As System.Windows.Forms.Timer
    Friend WithEvents prgOverall As System.Windows.Forms.ProgressBar
    Friend WithEvents GradHeader As UI.Windows.Forms.GradientFormHeader
    Friend WithEvents tmStartData As System.Windows.Forms.Timer
End Class
End Namespace
