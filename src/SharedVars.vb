''' <summary>
''' State that the command fills before the dialog opens.
''' </summary>
Public Module SharedVars
    ''' <summary>The keynote library.</summary>
    Public kn_NextGenDoc As List(Of cl_kn_NextGenDoc)
    ''' <summary>Elements whose keynote the library lacks.</summary>
    Public UnrelatedKNElements As List(Of cl_ExistingRevitElements)
    ''' <summary>True while the tree shows search results, which expanding must not reload.</summary>
    Public Searching As Boolean
End Module
