''' <summary>
''' One keynote of the keynote library, as read from its file.
''' </summary>
Public Class cl_kn_NextGenDoc
    Public KeynoteNo As String
    Public KeynoteText As String
    ''' <summary>The parent's KeynoteNo, or "Root" at the top level.</summary>
    Public KeynoteParant As String
    ''' <summary>WS (a worksection), Clause or UserRoot.</summary>
    Public KeynoteType As String
    ''' <summary>DuplicateWS for a worksection that the library holds twice.</summary>
    Public KeynoteStatus As String
    Public KeynoteDeleted As Boolean
    Public dateModified As String
    Public superToolTipProv As NodeSuperTooltipProvider
End Class
