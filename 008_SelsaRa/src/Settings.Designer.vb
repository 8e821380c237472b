Public Class Settings

    Public Shared ReadOnly Property WindowMinWidth() As Double
        Get
            Return My.Settings.WindowMinWidth
        End Get
    End Property

    Public Shared ReadOnly Property WindowMinHeight() As Double
        Get
            Return My.Settings.WindowMinHeight
        End Get
    End Property
End Class
