' Stand-in for MessageForm of the maker's messaging library (VelmeNex.ZennoRia.Messaging): a modal message
' window with a title, text, error code and icon, waiting for OK.
Namespace VelmeNex.ZennoRia.Messaging

    Public Class MessageForm
        Inherits Form

        Private Sub New(ByVal title As String, ByVal text As String, ByVal errorCode As String, ByVal icon As MessagingIcon)
            Me.Text = title
            Name = "MessageForm"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen

            Dim Pic As New PictureBox With {.Name = "picIcon", .Location = New Point(12, 12), .Size = New Size(32, 32)}
            If icon = MessagingIcon.Error Then Pic.Image = SystemIcons.Error.ToBitmap
            Dim TextSize As Size = TextRenderer.MeasureText(text, Font, New Size(360, 0), TextFormatFlags.WordBreak)
            Dim lblText As New Label With {.Name = "lblText", .Text = text, .Location = New Point(56, 12), _
                                           .Size = New Size(Math.Max(TextSize.Width + 4, 200), TextSize.Height + 4)}
            Dim Y As Integer = Math.Max(lblText.Bottom, Pic.Bottom) + 8
            Dim lblCode As New Label With {.Name = "lblErrorCode", .Text = "Error code: " & errorCode, _
                                           .Location = New Point(56, Y), .AutoSize = True, .Visible = errorCode <> ""}
            If errorCode <> "" Then Y += 24
            Dim cmdOK As New Button With {.Name = "cmdOK", .Text = "OK", .DialogResult = DialogResult.OK, .Size = New Size(75, 23)}
            ClientSize = New Size(lblText.Right + 12, Y + cmdOK.Height + 12)
            cmdOK.Location = New Point(ClientSize.Width - cmdOK.Width - 12, Y)
            Controls.AddRange(New Control() {Pic, lblText, lblCode, cmdOK})
            AcceptButton = cmdOK
            CancelButton = cmdOK
        End Sub

        ' Shows the message and returns once OK closes it.
        Public Shared Sub ShowMessage(ByVal title As String, ByVal text As String, ByVal errorCode As String, _
                                      ByVal buttons As MessageFunction, ByVal icon As MessagingIcon, ByVal sound As MessagingSounds)
            Using F As New MessageForm(title, text, errorCode, icon)
                If sound = MessagingSounds.Error Then System.Media.SystemSounds.Hand.Play()
                F.ShowDialog()
            End Using
        End Sub

    End Class

End Namespace
