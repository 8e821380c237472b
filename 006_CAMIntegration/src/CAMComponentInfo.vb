''' <summary>
''' Holds one component's placement record: a reference designator, X and Y position, orientation
''' and board side. All five values are kept as plain text, with no parsing or validation, and each
''' starts as an empty string rather than Nothing.
''' </summary>
Public Class CAMComponentInfo


    Private m_RefDes As String = ""
    Public Property RefDes As String
        Get
            Return m_RefDes
        End Get
        Set(value As String)
            ' The setter stores whatever it is given, so assigning Nothing replaces the empty
            ' default.
            m_RefDes = value
        End Set
    End Property
    Private m_X As String = ""
    Public Property X As String
        Get
            Return m_X
        End Get
        Set(value As String)
            m_X = value
        End Set
    End Property
    Private m_Y As String = ""
    Public Property Y As String
        Get
            Return m_Y
        End Get
        Set(value As String)
            m_Y = value
        End Set
    End Property
    Private m_Orientation As String = ""
    Public Property Orientation As String
        Get
            Return m_Orientation
        End Get
        Set(value As String)
            m_Orientation = value
        End Set
    End Property
    Private m_Side As String = ""
    Public Property Side As String
        Get
            Return m_Side
        End Get
        Set(value As String)
            m_Side = value
        End Set
    End Property


End Class
