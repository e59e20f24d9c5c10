' Stands in for DevExpress (DevExpress.XtraEditors.Controls): editor buttons, lookup columns,
' radio items and combo items that the editors and grid columns are given.
Imports System.Collections
Imports System.Drawing
Imports DevExpress.Utils

Namespace Global.DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Ellipsis
        Combo
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
    End Enum

    Public Enum BorderStyles
        NoBorder
    End Enum

    Public Class EditorButtonImageOptions
        Public Property Image As Image
    End Class

    Public Class EditorButton
        Public Sub New()
            Me.New(ButtonPredefines.Ellipsis)
        End Sub

        Public Sub New(ByVal paramKind As ButtonPredefines)
            Kind = paramKind
        End Sub

        ''' <summary>
        ''' Only the kind and caption are kept; the width, flags, image, shortcut, appearances, tips
        ''' and tag are dropped, unlike DevExpress, whose EditorButton keeps them.
        ''' </summary>
        Public Sub New(ByVal paramKind As ButtonPredefines, ByVal paramCaption As String, ByVal paramWidth As Integer,
                       ByVal paramEnabled As Boolean, ByVal paramVisible As Boolean, ByVal paramIsLeft As Boolean,
                       ByVal paramImageOptions As EditorButtonImageOptions, ByVal paramShortcut As KeyShortcut,
                       ByVal paramAppearance As AppearanceObject, ByVal paramAppearanceHovered As AppearanceObject,
                       ByVal paramAppearancePressed As AppearanceObject, ByVal paramAppearanceDisabled As AppearanceObject,
                       ByVal paramToolTip As String, ByVal paramTag As Object, ByVal paramSuperTip As Object,
                       ByVal paramToolTipAnchor As ToolTipAnchor)
            Kind = paramKind
            Caption = paramCaption
        End Sub

        Public Property Kind As ButtonPredefines
        Public Property Caption As String = String.Empty
    End Class

    Public Class EditorButtonCollection
        Inherits DxCollection(Of EditorButton)
    End Class

    Public Delegate Sub ButtonPressedEventHandler(ByVal sender As Object, ByVal e As ButtonPressedEventArgs)

    ''' <summary>
    ''' Has no Button property, unlike DevExpress, where e.Button is the button that was pressed.
    ''' </summary>
    Public Class ButtonPressedEventArgs
        Inherits EventArgs
    End Class

    Public Class LookUpColumnInfo
        ''' <summary>
        ''' Only the field name and caption are kept; DevExpress also keeps the width, format,
        ''' visibility, alignment and sorting.
        ''' </summary>
        Public Sub New(ByVal paramFieldName As String, ByVal paramCaption As String, ByVal paramWidth As Integer,
                       ByVal paramFormatType As FormatType, ByVal paramFormatString As String, ByVal paramVisible As Boolean,
                       ByVal paramAlignment As HorzAlignment, ByVal paramSortOrder As DevExpress.Data.ColumnSortOrder,
                       ByVal paramAllowSort As DefaultBoolean)
            FieldName = paramFieldName
            Caption = paramCaption
        End Sub

        Public Property FieldName As String = String.Empty
        Public Property Caption As String = String.Empty
    End Class

    Public Class LookUpColumnInfoCollection
        Inherits DxCollection(Of LookUpColumnInfo)
    End Class

    Public Class RadioGroupItem
        Public Sub New(ByVal paramValue As Object, ByVal paramDescription As String)
            Value = paramValue
            Description = paramDescription
        End Sub

        Public Property Value As Object
        Public Property Description As String

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Public Class RadioGroupItemCollection
        Inherits DxCollection(Of RadioGroupItem)
    End Class

    ''' <summary>
    ''' The items of a combo box editor; AddRange takes an array or any list.
    ''' </summary>
    Public Class ComboBoxItemCollection
        Inherits DxCollection(Of Object)
    End Class

End Namespace
