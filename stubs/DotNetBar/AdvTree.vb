' Stand-in for DevComponents DotNetBar's AdvTree, built on a Windows Forms TreeView. Only the
' members that the dialog calls: a node shows its cells side by side, markup as it is; there is
' no cell editing and no drag-and-drop beyond BeforeNodeDragStart.
Namespace DevComponents.AdvTree

    Public Class AdvTree
        Inherits TreeView
        Implements System.ComponentModel.ISupportInitialize

        Public ReadOnly Property BackgroundStyle As New DotNetBar.ElementStyle
        ''' <summary>
        ''' This is only stored. The underlying TreeView still toggles a node on double click, even
        ''' when this is False, unlike AdvTree, where False stops the toggle.
        ''' </summary>
        Public Property DoubleClickTogglesNode As Boolean
        Public Property FormattingEnabled As Boolean
        Public Property LicenseKey As String
        ''' <summary>
        ''' The connector's LineColor is never used, so lines keep the TreeView's default colour,
        ''' unlike AdvTree, which draws them in that colour.
        ''' </summary>
        Public Property NodesConnector As NodeConnector
        Public Property NodeStyle As DotNetBar.ElementStyle
        Public ReadOnly Property Styles As New List(Of DotNetBar.ElementStyle)

        Public Shadows Event BeforeExpand(sender As Object, e As AdvTreeNodeCancelEventArgs)
        Public Event NodeMouseDown(sender As Object, e As TreeNodeMouseEventArgs)
        Public Event NodeDoubleClick(sender As Object, e As TreeNodeMouseEventArgs)
        Public Event BeforeNodeDragStart(sender As Object, e As AdvTreeNodeCancelEventArgs)
        Public Event BeforeNodeDrop(sender As Object, e As TreeDragDropEventArgs)

        Public Shadows ReadOnly Property SelectedNode As Node
            Get
                Return MyBase.SelectedNode
            End Get
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnBeforeExpand(e As TreeViewCancelEventArgs)
            Dim args As New AdvTreeNodeCancelEventArgs(e.Node)
            RaiseEvent BeforeExpand(Me, args)
            e.Cancel = args.Cancel
            MyBase.OnBeforeExpand(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Dim pressed = GetNodeAt(e.Location)
            If pressed IsNot Nothing Then
                MyBase.SelectedNode = pressed
                RaiseEvent NodeMouseDown(Me, New TreeNodeMouseEventArgs(pressed))
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnNodeMouseDoubleClick(e As TreeNodeMouseClickEventArgs)
            RaiseEvent NodeDoubleClick(Me, New TreeNodeMouseEventArgs(e.Node))
            MyBase.OnNodeMouseDoubleClick(e)
        End Sub

        Protected Overrides Sub OnItemDrag(e As ItemDragEventArgs)
            Dim args As New AdvTreeNodeCancelEventArgs(e.Item)
            RaiseEvent BeforeNodeDragStart(Me, args)
            If Not args.Cancel Then MyBase.OnItemDrag(e)
        End Sub
    End Class

    ' Cells(0) is the node's own cell and holds its Text; added cells follow it.
    Public Class Node
        Inherits TreeNode

        Public ReadOnly Property Cells As New CellCollection(Me)

        Public Sub New()
            Cells.Add(New Cell)
        End Sub

        Public Shadows Property Text As String
            Get
                Return Cells(0).Text
            End Get
            Set(value As String)
                Cells(0).Text = value
            End Set
        End Property

        Public Property Expanded As Boolean
            Get
                Return IsExpanded
            End Get
            Set(value As Boolean)
                If value Then Expand() Else Collapse()
            End Set
        End Property

        Friend Sub ShowCells()
            ' The cell texts are joined with no separator, so each cell must carry its own
            ' spacing: "", "F10" and " - Floor tiling" show as "F10 - Floor tiling". AdvTree
            ' instead lays the cells out in columns.
            MyBase.Text = String.Concat(Cells.Select(Function(c) c.Text))
        End Sub
    End Class

    Public Class CellCollection
        Inherits System.Collections.ObjectModel.Collection(Of Cell)

        Private ReadOnly owner As Node

        Public Sub New(node As Node)
            owner = node
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, cell As Cell)
            MyBase.InsertItem(index, cell)
            cell.Parent = owner
            owner.ShowCells()
        End Sub
    End Class

    Public Class Cell
        Private cellText As String = ""
        Friend Parent As Node

        Public Property Editable As Boolean
        Public Property Tooltip As String

        Public Property Text As String
            Get
                Return cellText
            End Get
            Set(value As String)
                cellText = value
                Parent?.ShowCells()
            End Set
        End Property
    End Class

    Public Class NodeConnector
        Public Property LineColor As System.Drawing.Color
    End Class

    Public Class AdvTreeNodeCancelEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public ReadOnly Property Node As Node

        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

    Public Class TreeNodeMouseEventArgs
        Inherits EventArgs

        Public ReadOnly Property Node As Node

        Public Sub New(node As Node)
            Me.Node = node
        End Sub
    End Class

    Public Class TreeDragDropEventArgs
        Inherits EventArgs
    End Class

End Namespace
