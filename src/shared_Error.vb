Public Module shared_Error

    ''' <summary>
    ''' Logs an exception that the add-in caught and went on from.
    ''' </summary>
    Public Sub errorReport(ex As Exception)
        SharedCode.Logger("Error: " & ex.ToString())
    End Sub

End Module
