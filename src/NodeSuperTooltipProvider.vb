''' <summary>
''' Provides the tooltip of one keynote node in the tree.
''' </summary>
Public Class NodeSuperTooltipProvider
    Private ReadOnly tooltipNode As DevComponents.AdvTree.Node

    Public Sub New(node As DevComponents.AdvTree.Node)
        tooltipNode = node
    End Sub
End Class
