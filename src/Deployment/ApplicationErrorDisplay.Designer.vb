Namespace Deployment

    Partial Class ApplicationErrorDisplay
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

            If disposing Then

                If Not (Me.components Is Nothing) Then
                    Me.components.Dispose()

                End If

            End If

            MyBase.Dispose(disposing)

        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.txtError = New System.Windows.Forms.TextBox()
            Me.GradHeader = New VelmeNex.ZennoRia.UI.Windows.Forms.GradientFormHeader(Me.components)
            Me.SuspendLayout()
            '
            'txtError
            '
            Me.txtError.BackColor = System.Drawing.Color.White
            Me.txtError.Dock = System.Windows.Forms.DockStyle.Fill
            Me.txtError.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.txtError.Location = New System.Drawing.Point(0, 60)
            Me.txtError.Multiline = True
            Me.txtError.Name = "txtError"
            Me.txtError.ReadOnly = True
            Me.txtError.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.txtError.Size = New System.Drawing.Size(598, 374)
            Me.txtError.TabIndex = 3
            Me.txtError.WordWrap = False
            '
            'GradHeader
            '
            Me.GradHeader.DetailText = "See below for more detail about the error."
            Me.GradHeader.Dock = System.Windows.Forms.DockStyle.Top
            Me.GradHeader.LineColor = System.Drawing.Color.DarkRed
            Me.GradHeader.Location = New System.Drawing.Point(0, 0)
            Me.GradHeader.Name = "GradHeader"
            Me.GradHeader.ParentContainer = Nothing
            Me.GradHeader.PrimaryGradient = System.Drawing.Color.Maroon
            Me.GradHeader.PropertyToLocalize = "Title"
            Me.GradHeader.SecondaryGradient = System.Drawing.Color.Red
            Me.GradHeader.Size = New System.Drawing.Size(598, 60)
            Me.GradHeader.TabIndex = 4
            Me.GradHeader.TabStop = False
            Me.GradHeader.ThemeSupport = VelmeNex.ZennoRia.UI.Windows.Forms.ApplicationThemeSupport.Inherit
            Me.GradHeader.Title = "Error..."
            Me.GradHeader.TitleYOffset = 0
            '
            'ApplicationErrorDisplay
            '
            Me.ClientSize = New System.Drawing.Size(598, 434)
            Me.Controls.Add(Me.txtError)
            Me.Controls.Add(Me.GradHeader)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            Me.Name = "ApplicationErrorDisplay"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = ChrW(160) '---This is a non-breaking space character.
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents txtError As System.Windows.Forms.TextBox
        Friend WithEvents GradHeader As VelmeNex.ZennoRia.UI.Windows.Forms.GradientFormHeader

    End Class

End Namespace
