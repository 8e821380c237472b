' Stores a location as Decimal X and Y with a layer number. Each coordinate is exposed as
' eight-place invariant text, as the raw Decimal and as a Double.
Imports System.Globalization

<Serializable>
Public Class PCBElementLocation
  Private _x As Decimal = 0
  Private _y As Decimal = 0
  Private _layerNumber As Integer

  Public Property X As String
    Get
      ' Formatting rounds only the returned text; _x keeps its full precision.
      Return _x.ToString("F8", CultureInfo.InvariantCulture)
    End Get
    Set(value As String)
      ' The new text is compared with the current eight-place form, so "2.50000000" over a stored
      ' 2.5 skips parsing while "2.5" re-parses to the same value. Unparsable text throws.
      If Me.X <> value Then
        _x = Decimal.Parse(value, CultureInfo.InvariantCulture)
      End If
    End Set
  End Property

  Public ReadOnly Property Decimal_X As Decimal
    Get
      Return _x
    End Get
  End Property


  Public ReadOnly Property D_LocationX As Double
    Get
      Return Convert.ToDouble(_x)
    End Get
  End Property

  Public Property Y As String
    Get
      Return _y.ToString("F8", CultureInfo.InvariantCulture)
    End Get
    Set(value As String)
      If Me.Y <> value Then
        _y = Decimal.Parse(value, CultureInfo.InvariantCulture)
      End If
    End Set
  End Property

  Public ReadOnly Property Decimal_Y As Decimal
    Get
      Return _y
    End Get
  End Property

  Public ReadOnly Property D_LocationY As Double
    Get
      Return Convert.ToDouble(_y)
    End Get
  End Property

  Public Property LayerNumber As Integer
    Get
      Return _layerNumber
    End Get
    Set(value As Integer)
      If _layerNumber <> value Then
        _layerNumber = value
      End If
    End Set
  End Property


  Public Overrides Function ToString() As String
    Return "{_x: " & _x & ", _y: " & _y & ", _layerNumber: " & _layerNumber & "}"
  End Function
End Class
