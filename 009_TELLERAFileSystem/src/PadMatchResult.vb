''' <summary>
''' Information provided about the smart components of the
''' </summary>
<Serializable>
Public Class PadMatchResult

    Public Property SelectedLocation As TELLERAFileSystem.PCBElementLocation

    ''' <summary>
    ''' Usually two pads 
    ''' </summary>
    Public Property Pad As TELLERAFileSystem.PCBElement

    ''' <summary>
    ''' Useful to save time to retrieve the component owner
    ''' </summary>
    Public Property OwnerComponent As TELLERAFileSystem.SmartComponent

    ''' <summary>
    ''' Stores the three references as given, with no checks. Any of them may be Nothing.
    ''' </summary>
    Public Sub New(ByVal sel As TELLERAFileSystem.PCBElementLocation, ByVal pad As TELLERAFileSystem.PCBElement, ByVal comp As TELLERAFileSystem.SmartComponent)
        Me.SelectedLocation = sel
        Me.Pad = pad
        Me.OwnerComponent = comp
    End Sub

End Class
