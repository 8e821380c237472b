''' <summary>
''' The add-on's handle on the host program: one per process. CAM is the host's automation object
''' that CAMServer.CAMAttach bound when the add-on was launched; CAMFile, Layer, Selection, Tool and
''' Display call it late-bound.
''' </summary>
Public Class CAMObject
    Private Shared _instance As CAMObject = Nothing

    Public ReadOnly Property CAM As Object

    Private Sub New(addon As CAMServer.Addon)
        _CAM = CAMServer.CAMAttach.GetInstance(addon).CAM
    End Sub

    ''' <summary>
    ''' The instance for the add-on the connector serves (PCBNavigator).
    ''' </summary>
    Public Shared Function GetInstance() As CAMObject
        Return GetInstance(CAMServer.Addon.PCBNavigator.ToString())
    End Function

    ''' <summary>
    ''' The first call attaches for the add-on of that name (an Addon member); later calls return
    ''' the same instance.
    ''' </summary>
    Public Shared Function GetInstance(addon As String) As CAMObject
        If _instance Is Nothing Then
            _instance = New CAMObject(CType([Enum].Parse(GetType(CAMServer.Addon), addon), CAMServer.Addon))
        End If
        Return _instance
    End Function
End Class
