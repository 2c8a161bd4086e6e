Namespace Deployment

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Dialog for displaying textual errors with an appropriate caption.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class ApplicationErrorDisplay

#Region " Public Methods "

        ' Other initialization should go between the InitializeComponent() method call
        ' and this constructor end.
        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New(ByVal ErrorMessage As String, ByVal StackTrace As String)
            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.GradHeader.Title = ErrorMessage
            ' Both arguments must be non-Nothing, or Trim throws. The two line breaks leave a
            ' blank line between the message and the stack trace; the header title keeps the
            ' untrimmed message.
            Me.txtError.Text = ErrorMessage.Trim() + ControlChars.NewLine + ControlChars.NewLine + StackTrace.Trim()

        End Sub

#End Region

#Region " Event Handlers "

        ' Play the error sound.
        Private Sub ApplicationErrorDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Load runs once, before the form is first shown, so the sound plays as the dialog
            ' appears.
            System.Media.SystemSounds.Hand.Play()

        End Sub

#End Region

    End Class

End Namespace
