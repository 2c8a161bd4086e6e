' Stand-in for GradientFormHeader of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): the band across
' the top of a form that paints its HeaderImage, Title and DetailText over a gradient, with a line below.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class GradientFormHeader
        Inherits Control

        Private _Title As String = ""
        Private _DetailText As String = ""
        Private _HeaderImage As Image

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or _
                     ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.Selectable, False)
            Dock = DockStyle.Top
            Height = 60
            ForeColor = Color.White
        End Sub

        Public Property ParentContainer As ContainerControl
        Public Property PropertyToLocalize As String = ""
        Public Property ThemeSupport As ApplicationThemeSupport
        Public Property PrimaryGradient As Color = Color.MidnightBlue
        Public Property SecondaryGradient As Color = Color.SteelBlue
        Public Property LineColor As Color = Color.Navy
        Public Property TitleYOffset As Integer

        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
                Invalidate()
            End Set
        End Property

        Public Property DetailText As String
            Get
                Return _DetailText
            End Get
            Set(ByVal value As String)
                _DetailText = value
                Invalidate()
            End Set
        End Property

        Public Property HeaderImage As Image
            Get
                Return _HeaderImage
            End Get
            Set(ByVal value As Image)
                _HeaderImage = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim R As Rectangle = ClientRectangle
            If R.Width <= 0 OrElse R.Height <= 0 Then Return
            Using B As New LinearGradientBrush(R, PrimaryGradient, SecondaryGradient, LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(B, R)
            End Using
            Using P As New Pen(LineColor, 2)
                e.Graphics.DrawLine(P, 0, R.Bottom - 1, R.Right, R.Bottom - 1)
            End Using
            ' The image sits at the left, centred; the texts start to its right.
            Dim X As Integer = 10
            If _HeaderImage IsNot Nothing Then
                e.Graphics.DrawImage(_HeaderImage, X, (R.Height - _HeaderImage.Height) \ 2, _HeaderImage.Width, _HeaderImage.Height)
                X += _HeaderImage.Width + 10
            End If
            Using TitleFont As New Font(Font.FontFamily, Font.Size + 2, FontStyle.Bold)
                Dim Y As Integer = 8 + TitleYOffset
                TextRenderer.DrawText(e.Graphics, _Title, TitleFont, New Rectangle(X, Y, R.Width - X - 6, TitleFont.Height), _
                                      ForeColor, TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
                Y += TitleFont.Height + 4
                TextRenderer.DrawText(e.Graphics, _DetailText, Font, New Rectangle(X + 8, Y, R.Width - X - 14, R.Height - Y - 3), _
                                      ForeColor, TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
            End Using
            MyBase.OnPaint(e)
        End Sub

    End Class

End Namespace
