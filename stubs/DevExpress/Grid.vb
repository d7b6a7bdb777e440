' Stands in for the DevExpress WinForms grid (XtraGrid): a read-only DataGridView that lists a list of
' row objects, one column per named property, with full-row selection.

Imports System.Collections.ObjectModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    ''' <summary>Shows its MainView's columns for the rows of DataSource (any list of objects).</summary>
    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        Friend ReadOnly Grid As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = SystemColors.Window,
            .BorderStyle = BorderStyle.FixedSingle}
        Private MainViewValue As BaseView
        Private DataSourceValue As Object

        Public Sub New()
            ' The focused row is light, so the colours a RowCellStyle handler gives stay readable.
            Grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(204, 228, 247)
            Grid.DefaultCellStyle.SelectionForeColor = SystemColors.ControlText
            Controls.Add(Grid)
            If WindowsFormsSettings.DefaultFont IsNot Nothing Then Font = WindowsFormsSettings.DefaultFont
        End Sub

        ''' <summary>
        ''' In this stub the list is only kept and never read, so a view added here is not tied to
        ''' the control. In DevExpress, the control holds on to every view in its ViewCollection.
        ''' </summary>
        Public ReadOnly Property ViewCollection As New List(Of BaseView)

        Public Property MainView As BaseView
            Get
                Return MainViewValue
            End Get
            Set(value As BaseView)
                MainViewValue = value
                If value IsNot Nothing Then value.GridControl = Me
            End Set
        End Property

        Public Property DataSource As Object
            Get
                Return DataSourceValue
            End Get
            Set(value As Object)
                DataSourceValue = value
                RefreshDataSource()
            End Set
        End Property

        ''' <summary>Reads the rows of DataSource again.</summary>
        Public Sub RefreshDataSource()
            If MainViewValue IsNot Nothing Then MainViewValue.LoadRows()
        End Sub

        ''' <summary>
        ''' Both calls do nothing in this stub: changes made between them apply at once. In
        ''' DevExpress, BeginInit and EndInit hold back updates until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private GridControlValue As GridControl

        Public Property Name As String = ""

        ''' <summary>The control that shows this view.</summary>
        Public Property GridControl As GridControl
            Get
                Return GridControlValue
            End Get
            Set(value As GridControl)
                If value Is GridControlValue Then Exit Property
                Dim Old As GridControl = GridControlValue
                GridControlValue = value
                OnGridControlChanged(Old)
                If value IsNot Nothing AndAlso value.MainView Is Nothing Then value.MainView = Me
            End Set
        End Property

        Protected MustOverride Sub OnGridControlChanged(Old As GridControl)

        Friend MustOverride Sub LoadRows()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' This stub carries only the new handle. In DevExpress, the event arguments also give
    ''' PrevFocusedRowHandle.
    ''' </summary>
    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs

        Public Sub New(FocusedRowHandle As Integer)
            Me.FocusedRowHandle = FocusedRowHandle
        End Sub

        Public ReadOnly Property FocusedRowHandle As Integer
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    ''' <summary>
    ''' The columns, options and row events of a grid. Row handles are the row positions as shown,
    ''' from 0; -1 means no row.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        ''' <summary>
        ''' This stub uses -1 for no focused row. In DevExpress, that value is
        ''' GridControl.InvalidRowHandle, and negative handles stand for group rows.
        ''' </summary>
        Private FocusedHandle As Integer = -1
        Private Loading As Boolean

        Public Event FocusedRowChanged As EventHandler(Of FocusedRowChangedEventArgs)
        Public Event RowCellStyle As EventHandler(Of RowCellStyleEventArgs)

        Public Sub New()
            Columns = New GridColumnCollection(Me)
            OptionsView = New GridOptionsView(Me)
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
        Public ReadOnly Property OptionsView As GridOptionsView
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection()

        Private ReadOnly Property Grid As DataGridView
            Get
                Return If(GridControl Is Nothing, Nothing, GridControl.Grid)
            End Get
        End Property

        Protected Overrides Sub OnGridControlChanged(Old As GridControl)
            If Old IsNot Nothing Then
                RemoveHandler Old.Grid.CellFormatting, AddressOf Grid_CellFormatting
                RemoveHandler Old.Grid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            End If
            If Grid Is Nothing Then Exit Sub
            AddHandler Grid.CellFormatting, AddressOf Grid_CellFormatting
            AddHandler Grid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            ApplyOptions()
            RebuildColumns()
        End Sub

        Friend Sub ApplyOptions()
            If Grid IsNot Nothing Then Grid.RowHeadersVisible = OptionsView.ShowIndicator
        End Sub

        Friend Sub RebuildColumns()
            If Grid Is Nothing Then Exit Sub
            Grid.Columns.Clear()
            ' In this stub, every column in the collection is shown, however it was added. In
            ' DevExpress, a column added with Columns.Add stays hidden until it is made visible,
            ' and only AddVisible shows it at once.
            For Each Column As GridColumn In Columns
                Dim Shown As New DataGridViewTextBoxColumn With {.Tag = Column, .MinimumWidth = 20}
                Grid.Columns.Add(Shown)
                ShowColumn(Column, Shown)
            Next
            LoadRows()
        End Sub

        ''' <summary>Widths share out the grid's width in proportion, so the columns fill it.</summary>
        Friend Sub ColumnChanged(Column As GridColumn)
            If Grid Is Nothing Then Exit Sub
            For Each Shown As DataGridViewColumn In Grid.Columns
                If Shown.Tag Is Column Then ShowColumn(Column, Shown)
            Next
        End Sub

        Private Shared Sub ShowColumn(Column As GridColumn, Shown As DataGridViewColumn)
            Shown.HeaderText = Column.Caption
            Shown.FillWeight = Math.Max(1, Column.Width)
            Shown.SortMode = If(Column.OptionsColumn.AllowSort = DefaultBoolean.False,
                                DataGridViewColumnSortMode.NotSortable, DataGridViewColumnSortMode.Automatic)
        End Sub

        ''' <summary>Fills the rows from the control's DataSource; the focused row stays where it was when it still exists.</summary>
        Friend Overrides Sub LoadRows()
            If Grid Is Nothing Then Exit Sub
            Loading = True
            Try
                Grid.Rows.Clear()
                ' In this stub, rows are read only here. That happens when DataSource is set, when
                ' RefreshDataSource runs and when the columns are rebuilt, so later list changes
                ' stay unseen. A DataTable is not IEnumerable, so as a DataSource it gives no
                ' rows. In DevExpress, the grid binds a DataTable and follows IBindingList change
                ' events.
                Dim Items As System.Collections.IEnumerable = TryCast(GridControl.DataSource, System.Collections.IEnumerable)
                If Items IsNot Nothing AndAlso Grid.Columns.Count > 0 Then
                    For Each Item As Object In Items
                        Dim Values As Object() = Columns.Select(Function(C) ReadField(Item, C.FieldName)).ToArray()
                        Grid.Rows(Grid.Rows.Add(Values)).Tag = Item
                    Next
                End If
            Finally
                Loading = False
            End Try
            Dim Count As Integer = Grid.Rows.Count
            FocusedRowHandle = If(FocusedHandle >= 0 AndAlso FocusedHandle < Count, FocusedHandle, If(Count > 0, 0, -1))
        End Sub

        Private Shared Function ReadField(Item As Object, FieldName As String) As Object
            If Item Is Nothing Then Return Nothing
            Dim Prop As Reflection.PropertyInfo = Item.GetType().GetProperty(FieldName)
            Return If(Prop Is Nothing, Nothing, Prop.GetValue(Item, Nothing))
        End Function

        ''' <summary>Setting it selects that row in the grid.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return FocusedHandle
            End Get
            Set(value As Integer)
                If Grid IsNot Nothing Then
                    Loading = True
                    Try
                        If value >= 0 AndAlso value < Grid.Rows.Count Then
                            Grid.CurrentCell = Grid.Rows(value).Cells(0)
                            Grid.Rows(value).Selected = True
                        Else
                            Grid.ClearSelection()
                        End If
                    Finally
                        Loading = False
                    End Try
                End If
                ChangeFocus(value)
            End Set
        End Property

        Private Sub ChangeFocus(Handle As Integer)
            If Handle = FocusedHandle Then Exit Sub
            FocusedHandle = Handle
            RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(Handle))
        End Sub

        ''' <summary>The row object shown at that handle, or Nothing.</summary>
        Public Function GetRow(RowHandle As Integer) As Object
            ' In this stub, a handle is the row's shown position, and sorting by a header click
            ' reorders the rows. In DevExpress, a data row's handle follows its data-source order,
            ' whatever the sort.
            If Grid Is Nothing OrElse RowHandle < 0 OrElse RowHandle >= Grid.Rows.Count Then Return Nothing
            Return Grid.Rows(RowHandle).Tag
        End Function

        Private Sub Grid_CurrentCellChanged(sender As Object, e As EventArgs)
            If Loading OrElse Grid.CurrentCell Is Nothing Then Exit Sub
            ' Mono moves the row on a click before the grid takes the focus, hence the mouse test.
            If Grid.ContainsFocus OrElse Control.MouseButtons <> MouseButtons.None Then
                ' The user moved to another row (click, arrow keys, or sorting).
                ChangeFocus(Grid.CurrentCell.RowIndex)
            ElseIf Grid.CurrentCell.RowIndex <> FocusedHandle AndAlso Grid.IsHandleCreated Then
                ' The grid moved by itself (Mono re-binds it when it is shown): the focused row is put
                ' back once the grid is done.
                Grid.BeginInvoke(New Action(Sub() FocusedRowHandle = FocusedHandle))
            End If
        End Sub

        ''' <summary>Asks RowCellStyle handlers for each cell drawn and applies what they set.</summary>
        Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim Column As GridColumn = TryCast(Grid.Columns(e.ColumnIndex).Tag, GridColumn)
            If Column Is Nothing Then Exit Sub
            Dim Args As New RowCellStyleEventArgs(e.RowIndex, Column, e.Value)
            RaiseEvent RowCellStyle(Me, Args)
            Dim App As AppearanceObject = Args.Appearance
            If App.Options.UseBackColor Then e.CellStyle.BackColor = App.BackColor
            If App.Options.UseForeColor Then
                e.CellStyle.ForeColor = App.ForeColor
                e.CellStyle.SelectionForeColor = App.ForeColor
            End If
            If App.Options.UseFont AndAlso App.Font IsNot Nothing Then e.CellStyle.Font = App.Font
        End Sub
    End Class

    Public Class RowCellStyleEventArgs
        Inherits EventArgs

        Public Sub New(RowHandle As Integer, Column As GridColumn, CellValue As Object)
            Me.RowHandle = RowHandle
            Me.Column = Column
            Me.CellValue = CellValue
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property CellValue As Object
        Public ReadOnly Property Appearance As New AppearanceObject()
    End Class

    Public Class GridOptionsView
        Private ReadOnly View As GridView
        Private ShowIndicatorValue As Boolean = True

        Friend Sub New(View As GridView)
            Me.View = View
        End Sub

        ''' <summary>Kept only: this grid has no group panel.</summary>
        Public Property ShowGroupPanel As Boolean = True

        ''' <summary>The row header column at the left.</summary>
        Public Property ShowIndicator As Boolean
            Get
                Return ShowIndicatorValue
            End Get
            Set(value As Boolean)
                ShowIndicatorValue = value
                View.ApplyOptions()
            End Set
        End Property
    End Class

    Public Class GridOptionsBehavior
        ''' <summary>Kept only: this grid is always read-only.</summary>
        Public Property Editable As Boolean = True
    End Class

    Public Class GridOptionsSelection
        ''' <summary>Kept only: the whole focused row is highlighted, never one cell.</summary>
        Public Property EnableAppearanceFocusedCell As Boolean = True
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    ''' <summary>A column showing the property named FieldName of each row object.</summary>
    Public Class GridColumn
        Friend View As GridView
        Private WidthValue As Integer = 75

        Public Sub New()
            OptionsColumn = New OptionsColumn(Me)
        End Sub

        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public ReadOnly Property OptionsColumn As OptionsColumn

        Public Property Width As Integer
            Get
                Return WidthValue
            End Get
            Set(value As Integer)
                WidthValue = value
                Changed()
            End Set
        End Property

        Friend Sub Changed()
            If View IsNot Nothing Then View.ColumnChanged(Me)
        End Sub
    End Class

    Public Class OptionsColumn
        Private ReadOnly Column As GridColumn
        Private AllowSortValue As DefaultBoolean = DefaultBoolean.Default

        Friend Sub New(Column As GridColumn)
            Me.Column = Column
        End Sub

        ''' <summary>False stops sorting by a click on the column header.</summary>
        Public Property AllowSort As DefaultBoolean
            Get
                Return AllowSortValue
            End Get
            Set(value As DefaultBoolean)
                AllowSortValue = value
                Column.Changed()
            End Set
        End Property
    End Class

    Public Class GridColumnCollection
        Inherits Collection(Of GridColumn)

        Private ReadOnly View As GridView

        Friend Sub New(View As GridView)
            Me.View = View
        End Sub

        Public Function AddVisible(FieldName As String, Caption As String) As GridColumn
            Dim Column As New GridColumn With {.FieldName = FieldName, .Caption = Caption}
            Add(Column)
            Return Column
        End Function

        Public Function ColumnByFieldName(FieldName As String) As GridColumn
            Return Me.FirstOrDefault(Function(C) C.FieldName = FieldName)
        End Function

        Protected Overrides Sub InsertItem(Index As Integer, Item As GridColumn)
            Item.View = View
            MyBase.InsertItem(Index, Item)
            View.RebuildColumns()
        End Sub

        Protected Overrides Sub RemoveItem(Index As Integer)
            Item(Index).View = Nothing
            MyBase.RemoveItem(Index)
            View.RebuildColumns()
        End Sub

        Protected Overrides Sub SetItem(Index As Integer, Item As GridColumn)
            Me.Item(Index).View = Nothing
            Item.View = View
            MyBase.SetItem(Index, Item)
            View.RebuildColumns()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each Column As GridColumn In Me
                Column.View = Nothing
            Next
            MyBase.ClearItems()
            View.RebuildColumns()
        End Sub
    End Class

End Namespace
