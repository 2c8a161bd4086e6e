' Stand-in for PanelManager of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): a container whose
' pages are PanelManagerPage children; only its CurrentPage shows, filling it, and the other pages are hidden.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class PanelManager
        Inherits Panel
        Implements ISupportInitialize

        Private _CurrentPage As PanelManagerPage
        Private _Initializing As Boolean

        Public Sub New()
            PageCollection = New PanelManagerPageCollection(Me)
        End Sub

        ' The pages in order; the first is current until another is chosen.
        Public ReadOnly Property PageCollection As PanelManagerPageCollection
        Public Property ParentContainer As ContainerControl
        Public Property ShowPageNumbersInDesigner As Boolean

        Public Property CurrentPage As PanelManagerPage
            Get
                Return _CurrentPage
            End Get
            Set(ByVal value As PanelManagerPage)
                _CurrentPage = value
                ShowCurrentPage()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _Initializing = False
            ShowCurrentPage()
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            ShowCurrentPage()
        End Sub

        ' Shows the current page filling the manager, then hides every other page.
        Friend Sub ShowCurrentPage()
            If _Initializing Then Return
            If _CurrentPage Is Nothing AndAlso PageCollection.Count > 0 Then _CurrentPage = PageCollection(0)
            If _CurrentPage IsNot Nothing Then
                If Not Controls.Contains(_CurrentPage) Then Controls.Add(_CurrentPage)
                _CurrentPage.Dock = DockStyle.Fill
                _CurrentPage.Visible = True
            End If
            For Each C As Control In Controls
                If TypeOf C Is PanelManagerPage AndAlso C IsNot _CurrentPage Then C.Visible = False
            Next
        End Sub

    End Class

    Public Class PanelManagerPageCollection
        Inherits Collection(Of PanelManagerPage)

        Private ReadOnly _Owner As PanelManager

        Friend Sub New(ByVal owner As PanelManager)
            _Owner = owner
        End Sub

        Public Sub AddRange(ByVal pages As PanelManagerPage())
            For Each P As PanelManagerPage In pages
                If Not Contains(P) Then Add(P)
            Next
        End Sub

        ' A page added here becomes a child of the manager.
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PanelManagerPage)
            MyBase.InsertItem(index, item)
            If Not _Owner.Controls.Contains(item) Then _Owner.Controls.Add(item)
            _Owner.ShowCurrentPage()
        End Sub

    End Class

End Namespace
