''' <summary>
''' Drop-down entry that acts as a group heading: IsHeader is always True, Name returns GroupLabel
''' and Description is empty.
''' </summary>
Public Class DropDownHeaderItem
    Implements IDropDownItem
    Public Property GroupLabel As String

    Public ReadOnly Property Name As String
        Get
            Return GroupLabel
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property IsHeader As Boolean Implements IDropDownItem.IsHeader
        Get
            Return True
        End Get
    End Property


    Public Overrides Function ToString() As String
        ' Because IsHeader is always True here, ToString yields an empty string rather than the
        ' label.
        If IsHeader Then Return String.Empty
        Return Name
    End Function
End Class
