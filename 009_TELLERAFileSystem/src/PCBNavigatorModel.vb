''' <summary>
''' Holds the navigator's selection, filter texts, file paths, progress and detail state. The string
''' filters default to "All", and SelectedPCBSide stores a PCBLayer.Side value as an Integer,
''' starting at All (2).
''' </summary>
<Serializable()> Public Class PCBNavigatorModel
    Public Property CurrentRefDes As String = ""
    Public Property Requirements As Boolean

    Public Property FailRequirementsMessage As String

    Public Property SelectedPCBSide As Integer = PCBLayer.Side.All

    Private _SelectedSolderinTechnique As String = "All"
    Public Property SelectedSolderingTechnique As String
        Get
            Return _SelectedSolderinTechnique
        End Get
        Set(value As String)
            _SelectedSolderinTechnique = value
        End Set
    End Property

    Public Property SearchTextFilter As String

    Public Property BomFilePath As String

    Public Property PnPFilePath As String

    Public Property Selected_OPDnP As String = "All"
    Public Property Selected_Identified As String = "All"
    Public Property Selected_PartNumber As String = "All"

    ''' <summary>
    ''' ProgressValue is a plain Integer; no range is enforced here.
    ''' </summary>
    Public Property ProgressMessage As String
    Public Property ProgressValue As Integer

    Public Property Detail As ComponentDetail

    Private _HashFile As String = ""

End Class
