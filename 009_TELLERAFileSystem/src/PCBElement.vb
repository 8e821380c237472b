' Represents a board element whose center is kept both as normalized invariant-culture text and as
' a Decimal rounded to 8 places. Its size is held as Decimals behind Double properties. Setting
' centerX or centerY updates both forms together, and IsPADEqual relies on the normalized text to
' compare pads.
Imports System.Globalization

<Serializable>
Public Class PCBElement
  Dim DECIMAL_SEPARATOR As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
  Private m_centerX As String = String.Empty
  Private m_centerY As String = String.Empty
  Private m_dcenterX As Decimal = 0D
  Private m_dcenterY As Decimal = 0D
  Private m_dwidth As Decimal = 0D
  Private m_dlength As Decimal = 0D

  Public Overloads Property type As String
  Public Overloads Property refDes As String
  Public Overloads Property dCode As String

  Public Overloads Property centerX As String
    Get
      Return m_centerX
    End Get
    Set(value As String)
      Dim coord As Double = 0
      ' Commas become dots before invariant parsing, so "1,5" reads as 1.5 and "1.50" is stored as
      ' "1.5". Text that still fails, such as "1,234.5", stores "0" and a zero decimal. A Nothing
      ' value throws on Trim.
      If Double.TryParse(value.Trim().Replace(",", ".").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, coord) Then
        m_centerX = Math.Round(coord, 8).ToString(CultureInfo.InvariantCulture)
      Else
        m_centerX = "0"
      End If

      ' TryParse leaves coord at 0 on failure, and a parsed value outside the Decimal range, such
      ' as "1e30", throws in CDec.
      m_dcenterX = Math.Round(CDec(coord), 8)
    End Set
  End Property

  Public Overloads Property centerY As String
    Get
      Return m_centerY
    End Get
    Set(value As String)
      Dim coord As Double = 0
      If Double.TryParse(value.Trim().Replace(",", ".").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, coord) Then
        m_centerY = Math.Round(coord, 8).ToString(CultureInfo.InvariantCulture)
      Else
        m_centerY = "0"
      End If

      m_dcenterY = Math.Round(CDec(coord), 8)
    End Set
  End Property

  Public ReadOnly Overloads Property d_centerX As Double
    Get
      Return Convert.ToDouble(m_dcenterX)
    End Get
  End Property
  Public ReadOnly Overloads Property d_centerY As Double
    Get
      Return Convert.ToDouble(m_dcenterY)
    End Get
  End Property
  Public Overloads Property d_width As Double
    Get
      Return Convert.ToDouble(m_dwidth)
    End Get
    Set(value As Double)
      m_dwidth = Math.Round(CDec(value), 8)
    End Set
  End Property

  Public Overloads Property d_lenght As Double
    Get
      Return Convert.ToDouble(m_dlength)
    End Get
    Set(value As Double)
      m_dlength = Math.Round(CDec(value), 8)
    End Set
  End Property

  Public Property layer As Integer

  Public Property hasConflict As Boolean

  Public Function IsPADEqual(ByVal other As PCBElement) As Boolean
    ' And evaluates all three comparisons. Coordinates match by their normalized text, so centers
    ' entered as "2,0" and "2" compare equal.
    Return Me.dCode = other.dCode And Me.centerX = other.centerX And Me.centerY = other.centerY
  End Function

  Public Overrides Function ToString() As String
    Return "{refDes: """ & refDes & """, dCode: """ & dCode & """, centerX: """ & centerX & """, centerY: """ & centerY & """, layer: " & layer & "}"
  End Function
End Class
