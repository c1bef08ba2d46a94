' Stand-in for Revit's API, Autodesk.Revit.UI and Autodesk.Revit.Attributes: what an external
' command is handed, with only the members that the add-in calls.
Namespace Autodesk.Revit.UI

    Public Enum Result
        Succeeded
        Failed
        Cancelled
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As DB.ElementSet) As Result
    End Interface

    Public Class ExternalCommandData
        Public Property Application As UIApplication
    End Class

    Public Class UIApplication
        Public Property ActiveUIDocument As UIDocument
    End Class

    Public Class UIDocument
        Public Property Document As DB.Document
    End Class

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute

        Public ReadOnly Property Mode As TransactionMode

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class

End Namespace
