' Stands in for DevExpress (DevExpress.Utils, DevExpress.Data, DevExpress.LookAndFeel): the appearance,
' format, tooltip and look-and-feel settings the screens set, carried onto plain WinForms properties.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Global.DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum FormatType
        None
        DateTime
    End Enum

    Public Enum HorzAlignment
        [Default]
    End Enum

    Public Enum VertAlignment
        [Default]
    End Enum

    Public Enum WordWrap
        [Default]
    End Enum

    Public Enum Trimming
        [Default]
    End Enum

    Public Enum HKeyPrefix
        [Default]
        None
        Show
        Hide
    End Enum

    Public Enum ToolTipIconType
        None
        Information
        Warning
        [Error]
        Question
    End Enum

    Public Enum ToolTipAnchor
        [Default]
    End Enum

    ''' <summary>
    ''' A key combination given to an editor button.
    ''' </summary>
    Public Class KeyShortcut
        Public Sub New(ByVal paramKey As Keys)
        End Sub
    End Class

    Public Class AppearanceOptions
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseBackColor As Boolean
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property VAlignment As VertAlignment
        Public Property WordWrap As WordWrap
        Public Property Trimming As Trimming
        Public Property HotkeyPrefix As HKeyPrefix
    End Class

    ''' <summary>
    ''' Font and colours of a control or of a part of it. The control that owns it listens to Changed
    ''' and applies the values to itself.
    ''' </summary>
    Public Class AppearanceObject
        Private FFont As Font
        Private FForeColor As Color = Color.Empty
        Private FBackColor As Color = Color.Empty
        Private ReadOnly FOptions As New AppearanceOptions()
        Private ReadOnly FTextOptions As New TextOptions()

        Friend Event Changed As EventHandler

        Public Property Font As Font
            Get
                Return FFont
            End Get
            Set(ByVal value As Font)
                FFont = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return FForeColor
            End Get
            Set(ByVal value As Color)
                FForeColor = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return FBackColor
            End Get
            Set(ByVal value As Color)
                FBackColor = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property GradientMode As LinearGradientMode

        Public ReadOnly Property Options As AppearanceOptions
            Get
                Return FOptions
            End Get
        End Property

        Public ReadOnly Property TextOptions As TextOptions
            Get
                Return FTextOptions
            End Get
        End Property

        ''' <summary>
        ''' Puts the font and the text colour on the control; unset values leave the control's own.
        ''' </summary>
        Friend Sub ApplyTo(ByVal paramControl As Control)
            If FFont IsNot Nothing Then paramControl.Font = FFont
            If Not FForeColor.IsEmpty Then paramControl.ForeColor = FForeColor
        End Sub
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    Public Class FormatInfo
        Public Property FormatString As String = String.Empty
        Public Property FormatType As FormatType = FormatType.None
    End Class

    ''' <summary>
    ''' A list that takes several items at once and tells its owner when it changes.
    ''' </summary>
    Public Class DxCollection(Of T)
        Inherits Collection(Of T)

        Friend Event Changed As EventHandler

        Public Sub AddRange(ByVal paramItems As IEnumerable)
            For Each myItem As Object In paramItems
                Items.Add(CType(myItem, T))
                OnItemAdded(CType(myItem, T))
            Next
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnItemAdded(ByVal paramItem As T)
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            MyBase.InsertItem(index, item)
            OnItemAdded(item)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            MyBase.RemoveItem(index)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' The tooltips of the editors (ToolTip, ToolTipTitle) share one WinForms ToolTip.
    ''' </summary>
    Friend Module ToolTipSupport
        Private FToolTip As ToolTip

        Friend Sub Apply(ByVal paramControl As Control, ByVal paramText As String, ByVal paramTitle As String)
            If FToolTip Is Nothing Then FToolTip = New ToolTip()
            Dim strText As String = If(paramText, String.Empty)
            If Not String.IsNullOrEmpty(paramTitle) AndAlso strText <> String.Empty Then
                strText = paramTitle & Environment.NewLine & strText
            End If
            FToolTip.SetToolTip(paramControl, strText)
        End Sub
    End Module

End Namespace

Namespace Global.DevExpress.Data
    Public Enum ColumnSortOrder
        None
    End Enum
End Namespace

Namespace Global.DevExpress.LookAndFeel
    Public Enum LookAndFeelStyle
        Skin
    End Enum

    ''' <summary>
    ''' Skin settings: accepted and kept; the WinForms controls keep their own look.
    ''' </summary>
    Public Class UserLookAndFeel
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public Property SkinName As String = String.Empty
    End Class
End Namespace
