''' <summary>
''' Lets drop-down code tell header entries apart from ordinary items.
''' </summary>
Public Interface IDropDownItem
    ReadOnly Property IsHeader As Boolean
End Interface
