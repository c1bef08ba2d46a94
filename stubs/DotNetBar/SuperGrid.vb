' Stand-in for DevComponents DotNetBar's SuperGrid, built on a Windows Forms DataGridView.
' Only the members that the dialog calls: rows, check boxes and selection work; cells are not edited.

Namespace DevComponents.DotNetBar.SuperGrid

    Public Enum ColumnAutoSizeMode
        NotSet
        None
        AllCells
    End Enum

    Public Enum SelectionGranularity
        Cell
        Row
    End Enum

    Public Enum RelativeSelection
        None
    End Enum

    ' Named only as column editor types.
    Public Class GridComboTreeEditControl
    End Class

    Public Class GridComboBoxExEditControl
    End Class

    Public Class FilterColors
        Public Property SysFunction As System.Drawing.Color
    End Class

    Public Class SuperGridControl
        Inherits DataGridView

        Public ReadOnly Property FilterExprColors As New FilterColors
        Public Property LicenseKey As String
        Public ReadOnly Property PrimaryGrid As GridPanel

        Public Sub New()
            AllowUserToAddRows = False
            PrimaryGrid = New GridPanel(Me)
        End Sub

        ' A ticked check box counts at once, not when the cell is left.
        Protected Overrides Sub OnCurrentCellDirtyStateChanged(e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty Then CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub
    End Class

    Public Class GridPanel
        Private ReadOnly grid As SuperGridControl

        Public ReadOnly Property Rows As GridRowCollection
        Public Property InitialSelection As RelativeSelection
        ''' <summary>
        ''' This is kept but not applied, so every row is drawn alike, unlike SuperGrid, which
        ''' shades alternate rows.
        ''' </summary>
        Public Property UseAlternateRowStyle As Boolean

        Public Sub New(owner As SuperGridControl)
            grid = owner
            Rows = New GridRowCollection(Me)
        End Sub

        Public ReadOnly Property Columns As DataGridViewColumnCollection
            Get
                Return grid.Columns
            End Get
        End Property

        ' The check boxes take a column of their own in front of the grid's columns.
        Public Property CheckBoxes As Boolean
            Get
                Return TypeOf grid.Columns.Cast(Of DataGridViewColumn).FirstOrDefault() Is DataGridViewCheckBoxColumn
            End Get
            Set(value As Boolean)
                ' Setting False never removes the column, unlike SuperGrid, which hides the check
                ' boxes. The column also sits at Columns(0), where SuperGrid keeps check boxes out
                ' of its columns, so the columns' indexes shift by one.
                If value And Not CheckBoxes Then grid.Columns.Insert(0, New DataGridViewCheckBoxColumn With {.Width = 24})
            End Set
        End Property

        Public Property SelectionGranularity As SelectionGranularity
            Get
                Return If(grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect, SelectionGranularity.Row, SelectionGranularity.Cell)
            End Get
            Set(value As SelectionGranularity)
                grid.SelectionMode = If(value = SelectionGranularity.Row, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            End Set
        End Property

        Public Property ShowRowHeaders As Boolean
            Get
                Return grid.RowHeadersVisible
            End Get
            Set(value As Boolean)
                grid.RowHeadersVisible = value
            End Set
        End Property

        Friend Function AddRow(values As Object()) As DataGridViewRow
            Dim shown = If(CheckBoxes, {CObj(False)}.Concat(values).ToArray(), values)
            Return grid.Rows(grid.Rows.Add(shown))
        End Function
    End Class

    Public Class GridRowCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridRow)

        Private ReadOnly panel As GridPanel

        Public Sub New(owner As GridPanel)
            panel = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, row As GridRow)
            ' Only adding is mirrored in the DataGridView. Remove and Clear take a row from this
            ' collection but leave it on screen, unlike SuperGrid, where the row disappears.
            row.Shown = panel.AddRow(row.Values)
            row.CellOffset = If(panel.CheckBoxes, 1, 0)
            MyBase.InsertItem(index, row)
        End Sub
    End Class

    Public Class GridRow
        Friend ReadOnly Values As Object()
        Friend Shown As DataGridViewRow
        Friend CellOffset As Integer

        Public Property Tag As Object

        Public Sub New(ParamArray values As Object())
            Me.Values = values
        End Sub

        Public ReadOnly Property Cells(index As Integer) As DataGridViewCell
            Get
                Return Shown.Cells(index + CellOffset)
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return CellOffset = 1 AndAlso CBool(Shown.Cells(0).Value)
            End Get
            Set(value As Boolean)
                If CellOffset = 1 Then Shown.Cells(0).Value = value
            End Set
        End Property

        Public ReadOnly Property IsSelected As Boolean
            Get
                Return Shown.Selected
            End Get
        End Property
    End Class

    ' A column's Name is its header; its cells are not edited.
    Public Class GridColumn
        Inherits DataGridViewTextBoxColumn

        Public Property AllowEdit As Boolean
        Public Property EditorType As Type

        Public Sub New()
            MyBase.ReadOnly = True
        End Sub

        Public Shadows Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(value As String)
                MyBase.Name = value
                HeaderText = value
            End Set
        End Property

        Public Shadows Property AutoSizeMode As ColumnAutoSizeMode
            Get
                ' None is stored as NotSet, so a column set to None reads back as NotSet, unlike
                ' SuperGrid, which keeps the value set.
                Return If(MyBase.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, ColumnAutoSizeMode.AllCells, ColumnAutoSizeMode.NotSet)
            End Get
            Set(value As ColumnAutoSizeMode)
                MyBase.AutoSizeMode = If(value = ColumnAutoSizeMode.AllCells, DataGridViewAutoSizeColumnMode.AllCells, DataGridViewAutoSizeColumnMode.NotSet)
            End Set
        End Property
    End Class

End Namespace
