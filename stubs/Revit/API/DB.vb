' Stand-in for Revit's API, Autodesk.Revit.DB: a model held in memory, with only the members that
' the add-in calls. A Document holds its elements; a Parameter holds a string value.
Namespace Autodesk.Revit.DB

    Public Enum BuiltInParameter
        KEYNOTE_PARAM = -1140422
        KEYNOTE_NUMBER = -1140421
    End Enum

    Public Class Document
        ' Not Revit's: the stand-in's own store of the model's elements.
        Public ReadOnly Property Elements As New List(Of Element)

        Public Function GetElement(id As ElementId) As Element
            Return Elements.Find(Function(el) el.Id.ToString() = id.ToString())
        End Function
    End Class

    Public Class ElementId
        Private ReadOnly value As Integer

        Public Sub New(id As Integer)
            value = id
        End Sub

        Public Overrides Function ToString() As String
            Return value.ToString()
        End Function
    End Class

    Public Class Category
        Public Property Name As String
    End Class

    Public Class Element
        Public Property Id As ElementId
        Public Property Name As String
        Public Property Category As Category
        ' Not Revit's: the stand-in's store of the element's parameters by name.
        Public ReadOnly Property Parameters As New Dictionary(Of String, Parameter)

        Public ReadOnly Property Parameter(builtIn As BuiltInParameter) As Parameter
            Get
                ' The parameter is found by its name in the element's dictionary. Any built-in
                ' other than KEYNOTE_PARAM maps to "Key Value", whereas Revit finds a built-in
                ' parameter by its id.
                Return LookupParameter(If(builtIn = BuiltInParameter.KEYNOTE_PARAM, "Keynote", "Key Value"))
            End Get
        End Property

        Public Function LookupParameter(name As String) As Parameter
            Dim found As Parameter = Nothing
            Parameters.TryGetValue(name, found)
            Return found
        End Function
    End Class

    Public Class ElementType
        Inherits Element

        Public Property FamilyName As String
    End Class

    Public Class Material
        Inherits Element
    End Class

    Public Class Parameter
        Private value As String

        Public Function AsString() As String
            Return value
        End Function

        Public Function [Set](text As String) As Boolean
            value = text
            ' Set succeeds with no open transaction, unlike Revit, which throws when a parameter
            ' is changed outside a transaction. The test at the end depends on this.
            Return True
        End Function
    End Class

    Public Class ElementSet
    End Class

    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)

        Private found As IEnumerable(Of Element)

        Public Sub New(document As Document)
            found = document.Elements
        End Sub

        Public Function WhereElementIsElementType() As FilteredElementCollector
            found = found.OfType(Of ElementType)()
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            found = found.Where(Function(el) type.IsInstanceOfType(el))
            Return Me
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return found.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ' Changes take effect at once; a transaction only marks where they begin and end.
    Public Class Transaction
        Public Sub New(document As Document, name As String)
        End Sub

        Public Sub Start()
        End Sub

        Public Sub Commit()
        End Sub
    End Class

End Namespace
