''' <summary>
''' An element type or material of the model listed in the dialog: one with no keynote, or one
''' whose keynote the keynote library lacks.
''' </summary>
Public Class cl_ExistingRevitElements
    Public ElementID As Autodesk.Revit.DB.ElementId
    Public ElementName As String
    ''' <summary>Empty for an element with no family, such as a material.</summary>
    Public FamilyName As String
    Public Cat As String
    Public KeynoteNo As String
End Class
