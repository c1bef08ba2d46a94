' Stand-in for DevComponents DotNetBar (its label and style classes), built on Windows Forms'
' own Label. Only the members that the dialog calls; styling values are kept, not drawn.
Namespace DevComponents.DotNetBar

    Public Enum eCornerType
        Square
    End Enum

    Public Enum eStyleTextAlignment
        Near
    End Enum

    Public Class ElementStyle
        Public Property [Class] As String
        Public Property CornerType As eCornerType
        Public Property Name As String
        Public Property TextColor As System.Drawing.Color
        Public Property TextLineAlignment As eStyleTextAlignment
        Public Property WordWrap As Boolean
    End Class

    Public Class LabelX
        Inherits System.Windows.Forms.Label

        Public ReadOnly Property BackgroundStyle As New ElementStyle
        ' A Label wraps its text unless it sizes itself to one line.
        Public Property WordWrap As Boolean
            Get
                Return Not AutoSize
            End Get
            Set(value As Boolean)
                AutoSize = Not value
            End Set
        End Property
    End Class

End Namespace
