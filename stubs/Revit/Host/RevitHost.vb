' Stand-in for Revit, the host program: an example host that does Revit's part and no more. It
' opens a model, finds the add-in commands through the add-in manifests beside it and calls
' Execute on each, as Revit does when the user runs a command.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Module RevitHost

    ' The argument is a model: a tab-separated text file, one element a line (id, category,
    ' family name, empty for a material, name, keynote).
    <STAThread>
    Public Function Main(args As String()) As Integer
        Return If(RunCommands(OpenModel(args(0))) = Result.Succeeded, 0, 1)
    End Function

    Public Function OpenModel(path As String) As Document
        Dim doc As New Document
        For Each line In File.ReadAllLines(path)
            Dim fields = line.Split(vbTab)
            Dim el As Element = If(fields(2) = "", New Material, New ElementType With {.FamilyName = fields(2)})
            el.Id = New ElementId(CInt(fields(0)))
            el.Category = New Category With {.Name = fields(1)}
            el.Name = fields(3)
            For Each keynoteParameter In {"Keynote", "Key Value"}
                el.Parameters(keynoteParameter) = New Parameter
                el.Parameters(keynoteParameter).Set(fields(4))
            Next
            doc.Elements.Add(el)
        Next
        Return doc
    End Function

    Public Function RunCommands(doc As Document) As Result
        Dim data As New ExternalCommandData With {.Application = New UIApplication With {.ActiveUIDocument = New UIDocument With {.Document = doc}}}
        Dim outcome = Result.Succeeded
        For Each manifest In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.addin")
            For Each addIn In XDocument.Load(manifest).Root.Elements("AddIn").Where(Function(a) a.@Type = "Command")
                Dim addInAssembly = Reflection.Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(manifest), addIn.<Assembly>.Value))
                Dim command = DirectCast(addInAssembly.CreateInstance(addIn.<FullClassName>.Value), IExternalCommand)
                Dim message = ""
                outcome = command.Execute(data, message, New ElementSet)
                If outcome <> Result.Succeeded Then Return outcome
            Next
        Next
        Return outcome
    End Function

End Module
