''' <summary>
''' Holds one layer's editable attributes: name, number, type code, file extension, color,
''' visibility and polarity. Each setter except Polarity compares before storing, so an equal value
''' is not written again. No change event is raised.
''' </summary>
Public Class LayerModel


    ''' <summary>
    ''' No field has an initializer, so until set, strings read Nothing, numbers read 0, Visible
    ''' reads False and Polarity reads its enum's zero value.
    ''' </summary>
    Private _name As String
    Private _number As Integer
    Private _type As String
    Private _extension As String
    Private _color As Integer
    Private _colorHex As String
    Private _visible As Boolean
    Private _polarity As LayerPolarity

    Public Property Name As String
        Get
            Return _name
        End Get
        Set

            ' VB's `<>` on strings treats Nothing and "" as equal, so assigning "" while _name is
            ' Nothing leaves it Nothing. The same holds for Type, Extension and ColorHex.
            If _name <> Value Then
                _name = Value
            End If
        End Set
    End Property
    Public Property Number As Integer
        Get
            Return _number
        End Get
        Set

            If _number <> Value Then
                _number = Value
            End If
        End Set
    End Property
    Public Property Type As String
        Get
            Return _type
        End Get
        Set

            If _type <> Value Then
                _type = Value
            End If
        End Set
    End Property
    Public Property Extension As String
        Get
            Return _extension
        End Get
        Set

            If _extension <> Value Then
                _extension = Value

            End If
        End Set
    End Property
    ''' <summary>
    ''' Color and ColorHex are stored separately, and setting one does not update the other.
    ''' </summary>
    Public Property Color As Integer
        Get
            Return _color
        End Get
        Set

            If _color <> Value Then
                _color = Value
            End If

        End Set
    End Property

    Public Property ColorHex As String
        Get
            Return _colorHex
        End Get
        Set

            If _colorHex <> Value Then
                _colorHex = Value
            End If

        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return _visible
        End Get
        Set(value As Boolean)
            If _visible <> value Then
                _visible = value
            End If
        End Set
    End Property

    Public Property Polarity As LayerPolarity
        Get
            Return _polarity
        End Get
        Set(value As LayerPolarity)
            _polarity = value
        End Set
    End Property

End Class
