Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' The add-in command that opens the Unassigned Keynotes dialog on the active model.
''' </summary>
<Transaction(TransactionMode.Manual)>
Public Class cmd_reconcile
    Implements IExternalCommand

    ''' <summary>
    ''' Reads the keynote library into SharedVars, sorts the model's element types and materials
    ''' into two lists, hands the document to the dialog and shows it modally. It returns Succeeded
    ''' however the dialog was closed.
    ''' </summary>
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim doc = commandData.Application.ActiveUIDocument.Document

        ' The keynote library ships beside the add-in: one tab-separated keynote a line.
        Dim libraryPath = Path.Combine(Path.GetDirectoryName(GetType(cmd_reconcile).Assembly.Location), "KeynoteLibrary.txt")
        SharedVars.kn_NextGenDoc = New List(Of cl_kn_NextGenDoc)
        For Each line In File.ReadAllLines(libraryPath)
            Dim fields = line.Split(vbTab)
            ' Each line needs at least seven tab-separated fields; a shorter line throws
            ' IndexOutOfRangeException and ends the command. KeynoteDeleted is True only for the
            ' exact text "True", so "true" or "1" reads as not deleted.
            SharedVars.kn_NextGenDoc.Add(New cl_kn_NextGenDoc With {.KeynoteNo = fields(0), .KeynoteText = fields(1), .KeynoteParant = fields(2),
                .KeynoteType = fields(3), .KeynoteStatus = fields(4), .KeynoteDeleted = (fields(5) = "True"), .dateModified = fields(6)})
        Next

        ' Element types and materials with no keynote, or with one the library lacks, are listed.
        Dim frm As New frm_reconcile
        frm.mkElementsLst = New List(Of cl_ExistingRevitElements)
        SharedVars.UnrelatedKNElements = New List(Of cl_ExistingRevitElements)
        ' The second collector is needed because a Material is not an ElementType, so
        ' WhereElementIsElementType leaves materials out.
        For Each revitElement In New FilteredElementCollector(doc).WhereElementIsElementType().Concat(New FilteredElementCollector(doc).OfClass(GetType(Material)))
            ' A missing keynote parameter and a Nothing value both fall back to "", so both count
            ' as having no keynote.
            Dim keynote = If(revitElement.Parameter(BuiltInParameter.KEYNOTE_PARAM)?.AsString(), "")
            ' TryCast gives Nothing for a material, so FamilyName becomes "". Cat stays Nothing
            ' for an element with no category.
            Dim existingElement As New cl_ExistingRevitElements With {.ElementID = revitElement.Id, .ElementName = revitElement.Name,
                .FamilyName = If(TryCast(revitElement, ElementType)?.FamilyName, ""), .Cat = revitElement.Category?.Name, .KeynoteNo = keynote}
            ' An element whose keynote the library does hold goes into neither list. For example,
            ' "F10" is dropped, while "Z99" lands in UnrelatedKNElements.
            If keynote = "" Then
                frm.mkElementsLst.Add(existingElement)
            ElseIf Not SharedVars.kn_NextGenDoc.Exists(Function(kn) kn.KeynoteNo = keynote) Then
                SharedVars.UnrelatedKNElements.Add(existingElement)
            End If
        Next

        ' The form reads doc while it is shown, so doc must be set before ShowDialog, which blocks
        ' until the dialog closes.
        frm.doc = doc
        frm.ShowDialog()
        Return Result.Succeeded
    End Function

End Class
