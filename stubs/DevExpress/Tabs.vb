' Stands in for DevExpress (DevExpress.XtraTab, DevExpress.XtraTabbedMdi): a tab control whose pages
' can be hidden with PageVisible, and the tabbed-MDI manager, which shows each MDI child maximised.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.Utils

Namespace Global.DevExpress.XtraTab

    Public Enum TabHeaderLocation
        Top
        Bottom
        Left
        Right
    End Enum

    Public Enum TabOrientation
        [Default]
        Horizontal
        Vertical
    End Enum

    Public Class XtraTabPage
        Inherits TabPage

        Private FPageVisible As Boolean = True
        Private FOwner As TabControl

        ''' <summary>
        ''' A hidden page is taken out of its tab control and put back when shown again.
        ''' </summary>
        Public Property PageVisible As Boolean
            Get
                Return FPageVisible
            End Get
            Set(ByVal value As Boolean)
                FPageVisible = value
                ' Unlike DevExpress, where a hidden page stays in TabPages and only its header
                ' goes, this removes the page, so TabPages.Count and page indexes change, and
                ' showing it again adds it at the end, not at its old place.
                If Not value AndAlso TypeOf Parent Is TabControl Then
                    FOwner = DirectCast(Parent, TabControl)
                    FOwner.TabPages.Remove(Me)
                ElseIf value AndAlso FOwner IsNot Nothing AndAlso Not FOwner.TabPages.Contains(Me) Then
                    FOwner.TabPages.Add(Me)
                End If
            End Set
        End Property
    End Class

    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize

        Private FHeaderLocation As TabHeaderLocation = TabHeaderLocation.Top
        Private FMultiLine As DefaultBoolean = DefaultBoolean.Default

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(ByVal value As XtraTabPage)
                If TabPages.Contains(value) Then SelectedTab = value
            End Set
        End Property

        Public Property HeaderLocation As TabHeaderLocation
            Get
                Return FHeaderLocation
            End Get
            Set(ByVal value As TabHeaderLocation)
                FHeaderLocation = value
                Select Case value
                    Case TabHeaderLocation.Bottom : Alignment = TabAlignment.Bottom
                    Case TabHeaderLocation.Left : Alignment = TabAlignment.Left
                    Case TabHeaderLocation.Right : Alignment = TabAlignment.Right
                    Case Else : Alignment = TabAlignment.Top
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Only stored here; unlike DevExpress, it does not change how the headers are drawn.
        ''' </summary>
        Public Property HeaderOrientation As TabOrientation

        Public Shadows Property MultiLine As DefaultBoolean
            Get
                Return FMultiLine
            End Get
            Set(ByVal value As DefaultBoolean)
                FMultiLine = value
                MyBase.Multiline = (value = DefaultBoolean.True)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Global.DevExpress.XtraTabbedMdi

    ''' <summary>
    ''' Shows the MDI children of its parent form maximised, one at a time.
    ''' </summary>
    Public Class XtraTabbedMdiManager
        Inherits Component
        Implements ISupportInitialize

        Private FMdiParent As Form

        Public Sub New(ByVal paramContainer As IContainer)
            paramContainer.Add(Me)
        End Sub

        Public Property MdiParent As Form
            Get
                Return FMdiParent
            End Get
            Set(ByVal value As Form)
                If FMdiParent IsNot Nothing Then RemoveHandler FMdiParent.MdiChildActivate, AddressOf Parent_MdiChildActivate
                FMdiParent = value
                If FMdiParent IsNot Nothing Then AddHandler FMdiParent.MdiChildActivate, AddressOf Parent_MdiChildActivate
            End Set
        End Property

        Private Sub Parent_MdiChildActivate(ByVal sender As Object, ByVal e As EventArgs)
            Dim myChild As Form = FMdiParent.ActiveMdiChild
            If myChild IsNot Nothing AndAlso myChild.WindowState <> FormWindowState.Maximized Then myChild.WindowState = FormWindowState.Maximized
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
