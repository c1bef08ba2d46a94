Imports Autodesk.Revit.DB

Public Module SharedCode

    ''' <summary>
    ''' Appends a time-stamped line to the add-in's log file in the temp folder.
    ''' </summary>
    Public Sub Logger(message As String)
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "KeynoteReconcile.log"), Date.Now.ToString("s") & " " & message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Writes the element's keynote-link values to its parameters of those names; a parameter the
    ''' element lacks is skipped. Empty values clear the link.
    ''' </summary>
    Public Sub writeElementGUIDData(keynoteGUID As String, parentGUID As String, revitElement As Element, keynoteNo As String, dateModified As String)
        Dim names = {"Keynote GUID", "Keynote Parent GUID", "Keynote No", "Keynote Date Modified"}
        Dim values = {keynoteGUID, parentGUID, keynoteNo, dateModified}
        For i = 0 To names.Length - 1
            Dim linkParameter = revitElement.LookupParameter(names(i))
            If linkParameter IsNot Nothing Then linkParameter.Set(values(i))
        Next
    End Sub

End Module
