' Stands in for DevExpress (DevExpress.XtraGrid and its Views and Columns): a grid control that shows
' the rows of its DataSource (a DataTable or a BindingSource) in a WinForms DataGridView, with the
' columns its GridView lists and an optional record navigator underneath; the view reports the
' focused row's values.
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace Global.DevExpress.XtraGrid

    Public Class GridLevelNode
        Public Property RelationName As String = String.Empty
    End Class

    ''' <summary>
    ''' LevelTree, ViewCollection and the relation names are only stored here: the grid never opens
    ''' a master row into a detail view, unlike DevExpress, which shows the view that the level tree
    ''' names for a relation inside the master row.
    ''' </summary>
    Public Class GridLevelTree
        Private ReadOnly FNodes As New DxCollection(Of GridLevelNode)()

        Public ReadOnly Property Nodes As DxCollection(Of GridLevelNode)
            Get
                Return FNodes
            End Get
        End Property
    End Class

    Public Class NavigatorButton
        Private FVisible As Boolean = True
        Friend Item As ToolStripItem

        Public Property Visible As Boolean
            Get
                Return FVisible
            End Get
            Set(ByVal value As Boolean)
                FVisible = value
                If Item IsNot Nothing Then Item.Visible = value
            End Set
        End Property
    End Class

    Public Class NavigatorButtons
        Public ReadOnly Property Append As New NavigatorButton()
        Public ReadOnly Property Remove As New NavigatorButton()
        Public ReadOnly Property Edit As New NavigatorButton()
        Public ReadOnly Property EndEdit As New NavigatorButton()
        Public ReadOnly Property CancelEdit As New NavigatorButton()
        ''' <summary>
        ''' NextPage and PrevPage are never given a ToolStripItem, so setting their Visible changes
        ''' nothing on screen, unlike DevExpress, where it hides the button.
        ''' </summary>
        Public ReadOnly Property NextPage As New NavigatorButton()
        Public ReadOnly Property PrevPage As New NavigatorButton()
    End Class

    Public Class ControlNavigator
        Private ReadOnly FBar As ToolStrip

        Friend Sub New(ByVal paramBar As ToolStrip)
            FBar = paramBar
        End Sub

        Public ReadOnly Property Buttons As New NavigatorButtons()

        Public Property Margin As Padding
            Get
                Return FBar.Margin
            End Get
            Set(ByVal value As Padding)
                FBar.Margin = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The grid: a DataGridView filling the control and, with UseEmbeddedNavigator, a record
    ''' navigator (move, append, remove, edit, end and cancel edit) along the bottom.
    ''' </summary>
    Public Class GridControl
        Inherits Panel
        Implements ISupportInitialize

        Private ReadOnly FGrid As New DataGridView()
        Private ReadOnly FNavigatorBar As New BindingNavigator(True)
        Private ReadOnly FNavigator As ControlNavigator
        Private ReadOnly FRepositoryItems As New RepositoryItemCollection()
        Private ReadOnly FViewCollection As New DxCollection(Of BaseView)()
        Private ReadOnly FLevelTree As New GridLevelTree()
        Private FDataSource As Object
        Private FBinding As BindingSource
        Private FMasterBinding As BindingSource
        Private FDataMember As String = String.Empty
        Private FMasterRow As DataRow
        Private FFollowing As Boolean
        Private FMainView As BaseView
        Private FInitializing As Boolean

        Public Sub New()
            FGrid.Dock = DockStyle.Fill
            FGrid.AutoGenerateColumns = False
            FGrid.AllowUserToAddRows = False
            FGrid.AllowUserToDeleteRows = False
            FGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            FGrid.MultiSelect = False
            FGrid.RowHeadersWidth = 24
            AddHandler FGrid.DataError, AddressOf Grid_DataError
            AddHandler FGrid.CellContentClick, AddressOf Grid_CellContentClick
            AddHandler FGrid.CellClick, AddressOf Grid_CellClick

            FNavigatorBar.Dock = DockStyle.Bottom
            FNavigatorBar.GripStyle = ToolStripGripStyle.Hidden
            FNavigatorBar.Visible = False
            FNavigator = New ControlNavigator(FNavigatorBar)
            ' The appended row, filled with the table's defaults, becomes the current row and is posted
            ' at once, so rows can be added under it in a detail grid.
            AddHandler FNavigatorBar.AddNewItem.Click, AddressOf AddNewItem_Click
            With FNavigator.Buttons
                .Append.Item = FNavigatorBar.AddNewItem
                .Remove.Item = FNavigatorBar.DeleteItem
                .Edit.Item = AddNavigatorButton("Edit", Sub() FGrid.BeginEdit(True))
                .EndEdit.Item = AddNavigatorButton("End Edit", Sub() EndGridEdit())
                .CancelEdit.Item = AddNavigatorButton("Cancel Edit", Sub() CancelGridEdit())
            End With

            Controls.Add(FGrid)
            Controls.Add(FNavigatorBar)
        End Sub

        Private Sub AddNewItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            If FBinding Is Nothing OrElse FBinding.Count = 0 Then Exit Sub
            FBinding.Position = FBinding.Count - 1
            FBinding.EndEdit()
            BuildColumns()
        End Sub

        Private Function AddNavigatorButton(ByVal paramText As String, ByVal paramAction As Action) As ToolStripItem
            Dim myButton As New ToolStripButton(paramText)
            myButton.DisplayStyle = ToolStripItemDisplayStyle.Text
            AddHandler myButton.Click, Sub(sender, e) paramAction()
            FNavigatorBar.Items.Add(myButton)
            Return myButton
        End Function

        Public Property DataSource As Object
            Get
                Return FDataSource
            End Get
            Set(ByVal value As Object)
                If TypeOf FDataSource Is BindingSource Then
                    RemoveHandler FBinding.DataMemberChanged, AddressOf Binding_DataMemberChanged
                    RemoveHandler FBinding.DataSourceChanged, AddressOf Binding_DataSourceChanged
                End If
                FDataSource = value
                FBinding = TryCast(value, BindingSource)
                If FBinding IsNot Nothing Then
                    AddHandler FBinding.DataMemberChanged, AddressOf Binding_DataMemberChanged
                    AddHandler FBinding.DataSourceChanged, AddressOf Binding_DataSourceChanged
                    FDataMember = FBinding.DataMember
                    Binding_DataSourceChanged(FBinding, EventArgs.Empty)
                ElseIf value IsNot Nothing Then
                    FBinding = New BindingSource(value, String.Empty)
                End If
                FNavigatorBar.BindingSource = FBinding
                If Not FInitializing Then BuildColumns()
            End Set
        End Property

        Public Property MainView As BaseView
            Get
                Return FMainView
            End Get
            Set(ByVal value As BaseView)
                FMainView = value
                If value IsNot Nothing Then value.GridControl = Me
                If Not FInitializing Then BuildColumns()
            End Set
        End Property

        Public Property UseEmbeddedNavigator As Boolean
            Get
                Return FNavigatorBar.Visible
            End Get
            Set(ByVal value As Boolean)
                FNavigatorBar.Visible = value
            End Set
        End Property

        Public ReadOnly Property EmbeddedNavigator As ControlNavigator
            Get
                Return FNavigator
            End Get
        End Property

        Public ReadOnly Property RepositoryItems As RepositoryItemCollection
            Get
                Return FRepositoryItems
            End Get
        End Property

        Public ReadOnly Property ViewCollection As DxCollection(Of BaseView)
            Get
                Return FViewCollection
            End Get
        End Property

        Public ReadOnly Property LevelTree As GridLevelTree
            Get
                Return FLevelTree
            End Get
        End Property

        Friend ReadOnly Property Initializing As Boolean
            Get
                Return FInitializing
            End Get
        End Property

        ''' <summary>
        ''' The DataGridView that shows the rows.
        ''' </summary>
        Friend ReadOnly Property Grid As DataGridView
            Get
                Return FGrid
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            FInitializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            FInitializing = False
            BuildColumns()
        End Sub

        ''' <summary>
        ''' Lays out the grid columns from the view: its visible columns in VisibleIndex order, each
        ''' with the cell type its ColumnEdit calls for. A view without columns shows every field.
        ''' </summary>
        Friend Sub BuildColumns()
            Dim myView As GridView = TryCast(FMainView, GridView)
            FGrid.DataSource = Nothing
            FGrid.Columns.Clear()
            FGrid.AutoGenerateColumns = (myView Is Nothing OrElse myView.Columns.Count = 0)
            If myView IsNot Nothing Then
                FGrid.ReadOnly = myView.OptionsBehavior.ReadOnly
                FGrid.AutoSizeColumnsMode = If(myView.OptionsView.ColumnAutoWidth, DataGridViewAutoSizeColumnsMode.Fill, DataGridViewAutoSizeColumnsMode.None)
                For Each myColumn As GridColumn In myView.Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex)
                    FGrid.Columns.Add(CreateGridViewColumn(myColumn))
                Next
            End If
            FGrid.DataSource = FBinding
        End Sub

        Private Function CreateGridViewColumn(ByVal paramColumn As GridColumn) As DataGridViewColumn
            Dim myEdit As RepositoryItem = paramColumn.ColumnEdit
            Dim myColumn As DataGridViewColumn
            If TypeOf myEdit Is RepositoryItemCheckEdit Then
                myColumn = New DataGridViewCheckBoxColumn() With {.CellTemplate = New CheckEditCell(DirectCast(myEdit, RepositoryItemCheckEdit))}
            ElseIf TypeOf myEdit Is RepositoryItemComboBox Then
                Dim myCombo As RepositoryItemComboBox = DirectCast(myEdit, RepositoryItemComboBox)
                Dim myComboColumn As New DataGridViewComboBoxColumn() With {.MaxDropDownItems = Math.Max(1, Math.Min(100, myCombo.DropDownRows))}
                myComboColumn.Items.AddRange(myCombo.Items.ToArray())
                myColumn = myComboColumn
            ElseIf TypeOf myEdit Is RepositoryItemRadioGroup Then
                Dim myComboColumn As New DataGridViewComboBoxColumn()
                myComboColumn.Items.AddRange(DirectCast(myEdit, RepositoryItemRadioGroup).Items.Select(Function(i) i.Value).ToArray())
                myColumn = myComboColumn
            ElseIf myEdit IsNot Nothing AndAlso myEdit.GetType() Is GetType(RepositoryItemButtonEdit) Then
                ' A DataGridViewButtonColumn shows its button in every row whatever ShowButtonMode
                ' says, whereas DevExpress with ShowForFocusedRow shows editor buttons only in the
                ' focused row.
                myColumn = New DataGridViewButtonColumn()
            Else
                myColumn = New DataGridViewTextBoxColumn()
                If TypeOf myEdit Is RepositoryItemTimeEdit Then myColumn.DefaultCellStyle.Format = "HH:mm"
            End If
            myColumn.Tag = paramColumn
            myColumn.Name = paramColumn.Name
            myColumn.DataPropertyName = paramColumn.FieldName
            myColumn.HeaderText = paramColumn.Caption
            myColumn.MinimumWidth = Math.Max(2, paramColumn.MinWidth)
            myColumn.Width = Math.Max(myColumn.MinimumWidth, paramColumn.Width)
            ' A check box is toggled by Grid_CellClick, which writes ValueChecked/ValueUnchecked.
            myColumn.ReadOnly = TypeOf myEdit Is RepositoryItemCheckEdit OrElse Not IsEditable(paramColumn)
            If paramColumn.DisplayFormat.FormatType <> FormatType.None AndAlso paramColumn.DisplayFormat.FormatString <> String.Empty Then
                myColumn.DefaultCellStyle.Format = paramColumn.DisplayFormat.FormatString
            End If
            Return myColumn
        End Function

        Private Function IsEditable(ByVal paramColumn As GridColumn) As Boolean
            Dim myView As GridView = TryCast(FMainView, GridView)
            If myView IsNot Nothing AndAlso myView.OptionsBehavior.ReadOnly Then Return False
            Return Not (paramColumn.OptionsColumn.ReadOnly OrElse Not paramColumn.OptionsColumn.AllowEdit OrElse (paramColumn.ColumnEdit IsNot Nothing AndAlso paramColumn.ColumnEdit.ReadOnly))
        End Function

        Private Function CheckEditOf(ByVal paramColumnIndex As Integer) As RepositoryItemCheckEdit
            If paramColumnIndex < 0 Then Return Nothing
            Return TryCast(TryCast(FGrid.Columns(paramColumnIndex).Tag, GridColumn)?.ColumnEdit, RepositoryItemCheckEdit)
        End Function

        ''' <summary>
        ''' The row the grid's cursor is on (the binding's current row), or Nothing.
        ''' </summary>
        Friend Function FocusedRowView() As DataRowView
            If FBinding Is Nothing OrElse FBinding.Position < 0 OrElse FBinding.Position >= FBinding.Count Then Return Nothing
            Return TryCast(FBinding(FBinding.Position), DataRowView)
        End Function

        ''' <summary>
        ''' A detail grid's BindingSource is bound to its master BindingSource and a relation. Mono's
        ''' BindingSource drops such a DataMember while the master has no row, leaves the detail on
        ''' the old rows when the master's rows are reloaded, and fails when a detail of a detail turns
        ''' empty. So the grid keeps the relation name and itself binds the BindingSource to the child
        ''' rows of the master's current row, whenever that row changes.
        ''' </summary>
        Private Sub Binding_DataMemberChanged(ByVal sender As Object, ByVal e As EventArgs)
            If Not FFollowing AndAlso FBinding.DataMember <> String.Empty Then FDataMember = FBinding.DataMember
        End Sub

        Private Sub Binding_DataSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
            If FFollowing Then Exit Sub
            If FMasterBinding IsNot Nothing Then
                RemoveHandler FMasterBinding.CurrentChanged, AddressOf Master_CurrentChanged
                RemoveHandler FMasterBinding.ListChanged, AddressOf Master_ListChanged
            End If
            FMasterBinding = TryCast(FBinding.DataSource, BindingSource)
            If FMasterBinding Is Nothing OrElse FDataMember = String.Empty Then
                FMasterBinding = Nothing
                Exit Sub
            End If
            AddHandler FMasterBinding.CurrentChanged, AddressOf Master_CurrentChanged
            AddHandler FMasterBinding.ListChanged, AddressOf Master_ListChanged
            FollowMaster(True)
        End Sub

        Private Sub Master_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs)
            FollowMaster(False)
        End Sub

        Private Sub Master_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            If e.ListChangedType <> ListChangedType.PropertyDescriptorChanged AndAlso e.ListChangedType <> ListChangedType.ItemChanged Then FollowMaster(False)
        End Sub

        Private Sub FollowMaster(ByVal paramAlways As Boolean)
            Dim intPosition As Integer = FMasterBinding.Position
            Dim myMasterRow As DataRowView = If(intPosition >= 0 AndAlso intPosition < FMasterBinding.Count, TryCast(FMasterBinding(intPosition), DataRowView), Nothing)
            If Not paramAlways AndAlso myMasterRow?.Row Is FMasterRow Then Exit Sub
            Dim myView As DataView
            If myMasterRow IsNot Nothing Then
                myView = myMasterRow.CreateChildView(FDataMember)
            Else
                Dim myMasterView As DataView = TryCast(FMasterBinding.List, DataView)
                If myMasterView Is Nothing Then Exit Sub
                myView = New DataView(myMasterView.Table.ChildRelations(FDataMember).ChildTable, String.Empty, String.Empty, DataViewRowState.None) With {.AllowNew = False}
            End If
            FMasterRow = myMasterRow?.Row
            ' The grid lets go of the rows while the list is swapped: Mono's DataGridView would move to
            ' the old position in the new list.
            FFollowing = True
            Try
                FGrid.DataSource = Nothing
                FBinding.DataSource = myView
                If FBinding.DataMember <> String.Empty Then FBinding.DataMember = String.Empty
            Finally
                FFollowing = False
            End Try
            If Not FInitializing Then BuildColumns()
        End Sub

        Private Sub EndGridEdit()
            FGrid.EndEdit()
            If FBinding IsNot Nothing Then FBinding.EndEdit()
        End Sub

        Private Sub CancelGridEdit()
            FGrid.CancelEdit()
            If FBinding IsNot Nothing Then FBinding.CancelEdit()
        End Sub

        ''' <summary>
        ''' A value the cell can't take is marked on the cell instead of raising a message box.
        ''' </summary>
        Private Sub Grid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
            e.ThrowException = False
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso e.Exception IsNot Nothing Then
                FGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = e.Exception.Message
            End If
        End Sub

        ''' <summary>
        ''' A click on an editable check box cell turns its value over between ValueChecked and
        ''' ValueUnchecked.
        ''' </summary>
        Private Sub Grid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            Dim myCheck As RepositoryItemCheckEdit = CheckEditOf(e.ColumnIndex)
            If myCheck Is Nothing OrElse e.RowIndex < 0 OrElse Not IsEditable(DirectCast(FGrid.Columns(e.ColumnIndex).Tag, GridColumn)) Then Exit Sub
            Dim myRow As DataRowView = TryCast(FGrid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If myRow Is Nothing Then Exit Sub
            Dim strField As String = FGrid.Columns(e.ColumnIndex).DataPropertyName
            myRow(strField) = If(myCheck.IsChecked(myRow(strField)), myCheck.ValueUnchecked, myCheck.ValueChecked)
            FGrid.InvalidateCell(e.ColumnIndex, e.RowIndex)
        End Sub

        ''' <summary>
        ''' Pressing a button-edit cell raises the repository item's ButtonClick.
        ''' </summary>
        Private Sub Grid_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim myColumn As GridColumn = TryCast(FGrid.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim myEdit As RepositoryItemButtonEdit = TryCast(myColumn?.ColumnEdit, RepositoryItemButtonEdit)
            If myEdit Is Nothing OrElse Not TypeOf FGrid.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then Exit Sub
            ' Here the sender is the GridControl and the arguments name no button, whereas in
            ' DevExpress the sender is the in-place ButtonEdit and e.Button is the pressed button.
            myEdit.RaiseButtonClick(Me, New ButtonPressedEventArgs())
        End Sub
    End Class

    ''' <summary>
    ''' A check box cell that shows whether its value is the editor's ValueChecked.
    ''' </summary>
    Friend Class CheckEditCell
        Inherits DataGridViewCheckBoxCell

        Private FEdit As RepositoryItemCheckEdit

        Public Sub New()
        End Sub

        Friend Sub New(ByVal paramEdit As RepositoryItemCheckEdit)
            FEdit = paramEdit
        End Sub

        Public Overrides Function Clone() As Object
            Dim myCell As CheckEditCell = DirectCast(MyBase.Clone(), CheckEditCell)
            myCell.FEdit = FEdit
            Return myCell
        End Function

        Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle,
                                                       ByVal valueTypeConverter As TypeConverter, ByVal formattedValueTypeConverter As TypeConverter,
                                                       ByVal context As DataGridViewDataErrorContexts) As Object
            Return FEdit IsNot Nothing AndAlso FEdit.IsChecked(value)
        End Function

        ''' <summary>
        ''' Draws the box itself: Mono's check box cell draws only Boolean or CheckState values.
        ''' </summary>
        Protected Overrides Sub Paint(ByVal graphics As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, ByVal rowIndex As Integer,
                                      ByVal elementState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object,
                                      ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle,
                                      ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle,
                         paintParts And Not DataGridViewPaintParts.ContentForeground)
            If (paintParts And DataGridViewPaintParts.ContentForeground) = 0 Then Exit Sub
            Dim myState As CheckBoxState = If(FEdit IsNot Nothing AndAlso FEdit.IsChecked(value), CheckBoxState.CheckedNormal, CheckBoxState.UncheckedNormal)
            Dim myGlyph As Size = CheckBoxRenderer.GetGlyphSize(graphics, myState)
            CheckBoxRenderer.DrawCheckBox(graphics, New Point(cellBounds.X + (cellBounds.Width - myGlyph.Width) \ 2, cellBounds.Y + (cellBounds.Height - myGlyph.Height) \ 2), myState)
        End Sub
    End Class

End Namespace

Namespace Global.DevExpress.XtraGrid.Columns

    Public Class OptionsColumn
        Public Property [ReadOnly] As Boolean
        Public Property AllowEdit As Boolean = True
    End Class

    ''' <summary>
    ''' One column of a grid view: the field it shows, its caption, width, position and editor.
    ''' </summary>
    Public Class GridColumn
        Inherits Component

        Private FCaption As String
        Private FFieldName As String = String.Empty
        Private FVisible As Boolean
        Private FVisibleIndex As Integer = -1
        Private FWidth As Integer = 75
        Private FColumnEdit As RepositoryItem
        Friend View As GridView

        Public Property Name As String = String.Empty
        Public Property MinWidth As Integer = 20
        Public ReadOnly Property OptionsColumn As New OptionsColumn()
        Public ReadOnly Property DisplayFormat As New FormatInfo()

        Public Property FieldName As String
            Get
                Return FFieldName
            End Get
            Set(ByVal value As String)
                FFieldName = value
                OnChanged()
            End Set
        End Property

        ''' <summary>
        ''' Without a caption of its own, the field name split into words.
        ''' </summary>
        Public Property Caption As String
            Get
                If Not String.IsNullOrEmpty(FCaption) Then Return FCaption
                Return System.Text.RegularExpressions.Regex.Replace(FFieldName, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
            End Get
            Set(ByVal value As String)
                FCaption = value
                OnChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return FVisible
            End Get
            Set(ByVal value As Boolean)
                FVisible = value
                OnChanged()
            End Set
        End Property

        Public Property VisibleIndex As Integer
            Get
                Return FVisibleIndex
            End Get
            Set(ByVal value As Integer)
                FVisibleIndex = value
                FVisible = value >= 0
                OnChanged()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return FWidth
            End Get
            Set(ByVal value As Integer)
                FWidth = value
                OnChanged()
            End Set
        End Property

        Public Property ColumnEdit As RepositoryItem
            Get
                Return FColumnEdit
            End Get
            Set(ByVal value As RepositoryItem)
                FColumnEdit = value
                OnChanged()
            End Set
        End Property

        Private Sub OnChanged()
            If View IsNot Nothing Then View.OnColumnChanged()
        End Sub
    End Class

    Public Class GridColumnCollection
        Inherits DxCollection(Of GridColumn)

        Private ReadOnly FView As GridView

        Friend Sub New(ByVal paramView As GridView)
            FView = paramView
        End Sub

        ''' <summary>
        ''' The column bound to the field, or Nothing.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal paramFieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, paramFieldName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Protected Overrides Sub OnItemAdded(ByVal paramItem As GridColumn)
            paramItem.View = FView
        End Sub
    End Class

End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Base

    Public Enum ShowButtonModeEnum
        ShowForFocusedRow
    End Enum

    Public Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String = String.Empty
        Public Property GridControl As GridControl

        ''' <summary>
        ''' The view's BeginInit and EndInit do nothing here, whereas in DevExpress they hold off
        ''' the view's updates until EndInit; here BuildColumns is held back only by the
        ''' GridControl's own Initializing flag.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Global.DevExpress.XtraGrid.Views.Grid

    Public Class GridOptionsView
        ''' <summary>
        ''' BuildColumns reads only ColumnAutoWidth of these options. The group panel, detail
        ''' buttons, ShowButtonMode and even and odd row appearances are stored but ignored, unlike
        ''' DevExpress, where they show or hide the group panel and detail buttons and colour
        ''' alternate rows.
        ''' </summary>
        Public Property ShowGroupPanel As Boolean = True
        Public Property ColumnAutoWidth As Boolean = True
        Public Property ShowDetailButtons As Boolean = True
        Public Property ShowButtonMode As ShowButtonModeEnum
        Public Property EnableAppearanceEvenRow As Boolean
        Public Property EnableAppearanceOddRow As Boolean
    End Class

    Public Class GridOptionsBehavior
        Public Property [ReadOnly] As Boolean
    End Class

    Public Class GridOptionsEditForm
        Public Property PopupEditFormWidth As Integer
    End Class

    ''' <summary>
    ''' The column layout of a grid and the way to the focused row.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        Private ReadOnly FColumns As GridColumnCollection

        Public Sub New()
            FColumns = New GridColumnCollection(Me)
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return FColumns
            End Get
        End Property

        Public ReadOnly Property OptionsView As New GridOptionsView()
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()
        Public ReadOnly Property OptionsEditForm As New GridOptionsEditForm()
        ''' <summary>
        ''' PopupEditFormWidth and DetailHeight are stored but never read, because this grid shows
        ''' neither an edit form nor detail views; in DevExpress they size those.
        ''' </summary>
        Public Property DetailHeight As Integer = 350

        ''' <summary>
        ''' The value of the field in the focused row, or Nothing when no row is focused.
        ''' </summary>
        Public Function GetFocusedRowCellValue(ByVal paramFieldName As String) As Object
            Dim myRow As DataRowView = GridControl?.FocusedRowView()
            If myRow Is Nothing Then Return Nothing
            Return myRow(paramFieldName)
        End Function

        Public Function GetFocusedRowCellValue(ByVal paramColumn As GridColumn) As Object
            Return GetFocusedRowCellValue(paramColumn.FieldName)
        End Function

        ''' <summary>
        ''' Repaints the rows from the data source.
        ''' </summary>
        Public Sub RefreshData()
            If GridControl IsNot Nothing Then GridControl.Grid.Refresh()
        End Sub

        ''' <summary>
        ''' Shows the data source's value in the cell being edited.
        ''' </summary>
        Public Sub RefreshEditor(ByVal paramUpdateEditorValue As Boolean)
            If GridControl IsNot Nothing AndAlso GridControl.Grid.IsCurrentCellInEditMode Then GridControl.Grid.RefreshEdit()
        End Sub

        Friend Sub OnColumnChanged()
            If GridControl IsNot Nothing AndAlso Not GridControl.Initializing Then GridControl.BuildColumns()
        End Sub
    End Class

End Namespace
