' Stands in for DevExpress (DevExpress.XtraEditors.Repository): the editor settings objects. An editor
' (TextEdit, CheckEdit, ...) keeps one as its Properties and applies it to itself when it changes;
' a grid column keeps one as its ColumnEdit and the grid builds the matching cell type from it.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace Global.DevExpress.XtraEditors.Repository

    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Private FReadOnly As Boolean
        Private ReadOnly FAppearance As New AppearanceObject()

        ''' <summary>
        ''' Raised when a setting changes, so the editor that owns this object can apply it.
        ''' </summary>
        Friend Event PropertiesChanged As EventHandler

        Public Sub New()
            AddHandler FAppearance.Changed, Sub(sender, e) OnPropertiesChanged()
        End Sub

        Public Property Name As String = String.Empty
        Public Property AutoHeight As Boolean = True

        Public Property [ReadOnly] As Boolean
            Get
                Return FReadOnly
            End Get
            Set(ByVal value As Boolean)
                FReadOnly = value
                OnPropertiesChanged()
            End Set
        End Property

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return FAppearance
            End Get
        End Property

        Protected Sub OnPropertiesChanged()
            RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Empty here, so every setting made between BeginInit and EndInit still raises
        ''' PropertiesChanged at once, and EndInit raises it once more; DevExpress instead holds
        ''' updates back from BeginInit until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            OnPropertiesChanged()
        End Sub
    End Class

    Public Class MaskProperties
        Public Property EditMask As String = String.Empty
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem

        Private FUseSystemPasswordChar As Boolean
        Private FMaxLength As Integer
        Private ReadOnly FMask As New MaskProperties()

        Public Property UseSystemPasswordChar As Boolean
            Get
                Return FUseSystemPasswordChar
            End Get
            Set(ByVal value As Boolean)
                FUseSystemPasswordChar = value
                OnPropertiesChanged()
            End Set
        End Property

        ''' <summary>
        ''' 0 means no limit.
        ''' </summary>
        Public Property MaxLength As Integer
            Get
                Return FMaxLength
            End Get
            Set(ByVal value As Integer)
                FMaxLength = value
                OnPropertiesChanged()
            End Set
        End Property

        Public ReadOnly Property Mask As MaskProperties
            Get
                Return FMask
            End Get
        End Property
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit

        Private FScrollBars As ScrollBars = ScrollBars.Vertical
        Private FWordWrap As Boolean = True

        Public Property ScrollBars As ScrollBars
            Get
                Return FScrollBars
            End Get
            Set(ByVal value As ScrollBars)
                FScrollBars = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return FWordWrap
            End Get
            Set(ByVal value As Boolean)
                FWordWrap = value
                OnPropertiesChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit

        ''' <summary>
        ''' No handler is attached to this collection's Changed event, so adding or removing buttons
        ''' raises no PropertiesChanged and the owning editor is not told, unlike DevExpress, where
        ''' changing Buttons updates the editor.
        ''' </summary>
        Private ReadOnly FButtons As New EditorButtonCollection()
        Private FTextEditStyle As TextEditStyles = TextEditStyles.Standard

        Public Event ButtonClick As ButtonPressedEventHandler

        Public ReadOnly Property Buttons As EditorButtonCollection
            Get
                Return FButtons
            End Get
        End Property

        Public Property TextEditStyle As TextEditStyles
            Get
                Return FTextEditStyle
            End Get
            Set(ByVal value As TextEditStyles)
                FTextEditStyle = value
                OnPropertiesChanged()
            End Set
        End Property

        Friend Sub RaiseButtonClick(ByVal paramSender As Object, ByVal paramArgs As ButtonPressedEventArgs)
            RaiseEvent ButtonClick(paramSender, paramArgs)
        End Sub
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit

        Private ReadOnly FItems As New ComboBoxItemCollection()
        ''' <summary>
        ''' Unlike Appearance in the base class, these four appearances have no Changed handler, so
        ''' setting their font or colours raises no PropertiesChanged; in DevExpress such changes do
        ''' update the editor.
        ''' </summary>
        Private ReadOnly FAppearanceDisabled As New AppearanceObject()
        Private ReadOnly FAppearanceDropDown As New AppearanceObject()
        Private ReadOnly FAppearanceFocused As New AppearanceObject()
        Private ReadOnly FAppearanceReadOnly As New AppearanceObject()
        Private FDropDownRows As Integer = 7

        Public Sub New()
            AddHandler FItems.Changed, Sub(sender, e) OnPropertiesChanged()
        End Sub

        Public ReadOnly Property Items As ComboBoxItemCollection
            Get
                Return FItems
            End Get
        End Property

        Public ReadOnly Property AppearanceDisabled As AppearanceObject
            Get
                Return FAppearanceDisabled
            End Get
        End Property

        Public ReadOnly Property AppearanceDropDown As AppearanceObject
            Get
                Return FAppearanceDropDown
            End Get
        End Property

        Public ReadOnly Property AppearanceFocused As AppearanceObject
            Get
                Return FAppearanceFocused
            End Get
        End Property

        Public ReadOnly Property AppearanceReadOnly As AppearanceObject
            Get
                Return FAppearanceReadOnly
            End Get
        End Property

        Public Property DropDownRows As Integer
            Get
                Return FDropDownRows
            End Get
            Set(ByVal value As Integer)
                FDropDownRows = value
                OnPropertiesChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItemButtonEdit

        Private FMaxValue As Decimal
        Private FMinValue As Decimal

        ''' <summary>
        ''' With MaxValue and MinValue both 0 the value has no limits.
        ''' </summary>
        Public Property MaxValue As Decimal
            Get
                Return FMaxValue
            End Get
            Set(ByVal value As Decimal)
                FMaxValue = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property MinValue As Decimal
            Get
                Return FMinValue
            End Get
            Set(ByVal value As Decimal)
                FMinValue = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property IsFloatValue As Boolean = True
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Public Class RepositoryItemMemoExEdit
        Inherits RepositoryItemButtonEdit

        ''' <summary>
        ''' Plain auto-properties here, so unlike the same settings on RepositoryItemMemoEdit,
        ''' changing them raises no PropertiesChanged.
        ''' </summary>
        Public Property ScrollBars As ScrollBars = ScrollBars.Vertical
        Public Property WordWrap As Boolean = True
    End Class

    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItemButtonEdit

        Private FDataSource As Object
        Private FDisplayMember As String = String.Empty
        Private FValueMember As String = String.Empty
        Private FNullText As String = String.Empty
        ''' <summary>
        ''' Adding or removing columns raises no PropertiesChanged here, because nothing listens to
        ''' this collection's Changed event.
        ''' </summary>
        Private ReadOnly FColumns As New LookUpColumnInfoCollection()

        Public Property DataSource As Object
            Get
                Return FDataSource
            End Get
            Set(ByVal value As Object)
                FDataSource = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property DisplayMember As String
            Get
                Return FDisplayMember
            End Get
            Set(ByVal value As String)
                FDisplayMember = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property ValueMember As String
            Get
                Return FValueMember
            End Get
            Set(ByVal value As String)
                FValueMember = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property KeyMember As String = String.Empty

        ''' <summary>
        ''' The text shown while no value is chosen.
        ''' </summary>
        Public Property NullText As String
            Get
                Return FNullText
            End Get
            Set(ByVal value As String)
                FNullText = value
                OnPropertiesChanged()
            End Set
        End Property

        Public ReadOnly Property Columns As LookUpColumnInfoCollection
            Get
                Return FColumns
            End Get
        End Property
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem

        Private FCaption As String = String.Empty
        Private FValueChecked As Object = True
        Private FValueUnchecked As Object = False

        Public Property Caption As String
            Get
                Return FCaption
            End Get
            Set(ByVal value As String)
                FCaption = value
                OnPropertiesChanged()
            End Set
        End Property

        ''' <summary>
        ''' The edit value that stands for a checked box.
        ''' </summary>
        Public Property ValueChecked As Object
            Get
                Return FValueChecked
            End Get
            Set(ByVal value As Object)
                FValueChecked = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property ValueUnchecked As Object
            Get
                Return FValueUnchecked
            End Get
            Set(ByVal value As Object)
                FValueUnchecked = value
                OnPropertiesChanged()
            End Set
        End Property

        ''' <summary>
        ''' True when the value is ValueChecked (compared as text, so "Y" and True match their kind).
        ''' </summary>
        Friend Function IsChecked(ByVal paramValue As Object) As Boolean
            If paramValue Is Nothing OrElse IsDBNull(paramValue) Then Return False
            Return paramValue.Equals(FValueChecked) OrElse String.Equals(paramValue.ToString(), Convert.ToString(FValueChecked))
        End Function
    End Class

    Public Class RepositoryItemRadioGroup
        Inherits RepositoryItem

        Private ReadOnly FItems As New RadioGroupItemCollection()

        Public ReadOnly Property Items As RadioGroupItemCollection
            Get
                Return FItems
            End Get
        End Property
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem

        Private FMaximum As Integer = 100

        Public Property Maximum As Integer
            Get
                Return FMaximum
            End Get
            Set(ByVal value As Integer)
                FMaximum = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property ShowTitle As Boolean
    End Class

    Public Class RepositoryItemCollection
        Inherits DxCollection(Of RepositoryItem)
    End Class

End Namespace
