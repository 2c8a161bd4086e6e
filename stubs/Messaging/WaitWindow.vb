' Stand-in for WaitWindow of the maker's messaging library (VelmeNex.ZennoRia.Messaging): a component that shows
' a small window with a title and message while work goes on, on the thread of its SynchronizingObject.
Imports System.ComponentModel

Namespace VelmeNex.ZennoRia.Messaging

    Public Class WaitWindow
        Inherits Component

        Private _Window As Form

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property AutoSizeForm As Boolean = True
        Public Property DisplayTitle As Boolean = True
        Public Property Message As String = ""
        Public Property MessageFont As Font = Control.DefaultFont
        ' True centres the window on the screen, False on the SynchronizingObject's form.
        Public Property ShowInScreen As Boolean
        Public Property SynchronizingObject As ISynchronizeInvoke
        Public Property Title As String = ""
        Public Property TitleFont As Font = New Font(Control.DefaultFont, FontStyle.Bold)
        Public Property WaitWindowLocation As MessagingCardinalPosition = MessagingCardinalPosition.MiddleCenter

        ' Shows the window (replacing one already shown) and paints it at once, as the caller may then block.
        Public Sub ShowWaitWindow(ByVal title As String, ByVal message As String)
            If SynchronizingObject IsNot Nothing AndAlso SynchronizingObject.InvokeRequired Then
                SynchronizingObject.Invoke(New Action(Of String, String)(AddressOf ShowWaitWindow), New Object() {title, message})
                Return
            End If
            HideWaitWindow()
            Me.Title = title
            Me.Message = message

            Dim Owner As Form = TryCast(SynchronizingObject, Form)
            _Window = New Form With {.Name = "WaitWindow", .Text = title, .FormBorderStyle = FormBorderStyle.FixedToolWindow, _
                                     .ControlBox = False, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual}
            Dim Y As Integer = 12, W As Integer = 0
            If DisplayTitle Then AddLabel("lblTitle", title, TitleFont, Y, W)
            AddLabel("lblMessage", message, MessageFont, Y, W)
            _Window.ClientSize = New Size(W + 24, Y + 4)

            Dim Area As Rectangle = If(ShowInScreen OrElse Owner Is Nothing, _
                                       Screen.PrimaryScreen.WorkingArea, Owner.Bounds)
            _Window.Location = New Point(Area.Left + (Area.Width - _Window.Width) \ 2, Area.Top + (Area.Height - _Window.Height) \ 2)
            _Window.Show(Owner)
            _Window.Refresh()
        End Sub

        Public Sub HideWaitWindow()
            If SynchronizingObject IsNot Nothing AndAlso SynchronizingObject.InvokeRequired Then
                SynchronizingObject.Invoke(New MethodInvoker(AddressOf HideWaitWindow), Nothing)
                Return
            End If
            If _Window Is Nothing Then Return
            _Window.Close()
            _Window.Dispose()
            _Window = Nothing
        End Sub

        ' Adds a label below the ones before; AutoSizeForm fits the window to the text, otherwise it is 320 wide.
        Private Sub AddLabel(ByVal name As String, ByVal text As String, ByVal font As Font, ByRef y As Integer, ByRef width As Integer)
            Dim S As Size = TextRenderer.MeasureText(text, font, New Size(If(AutoSizeForm, 400, 296), 0), TextFormatFlags.WordBreak)
            If Not AutoSizeForm Then S.Width = 296
            _Window.Controls.Add(New Label With {.Name = name, .Text = text, .Font = font, .Location = New Point(12, y), _
                                                 .Size = New Size(S.Width + 4, S.Height + 4)})
            y += S.Height + 12
            width = Math.Max(width, S.Width + 4)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso _Window IsNot Nothing Then _Window.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
