''' <summary>
''' Plain data holders for a matching result between two reference designators. Each side carries
''' one PadPair, alongside an offset and a match count. A PadPair describes two points by their
''' midpoint, distance, angle in degrees, the first point's coordinates and two integer indices. It
''' has no logic beyond construction and ToString, so all values come from callers.
''' </summary>
Public Class MatchResult
  Public Property RefDesA As String
  Public Property RefDesB As String
  Public Property PadPairA As PadPair
  Public Property PadPairB As PadPair
  Public Property Offset As OffsetResult
  Public Property MatchesCount As Integer
End Class

Public Class OffsetResult
  Public Property OffsetX As Decimal
  Public Property OffsetY As Decimal
End Class

<Serializable>
Public Class PadPair
  Public Property MidX As Decimal
  Public Property MidY As Decimal
  Public Property Distance As Decimal
  Public Property AngleDeg As Decimal
  Public Property X1 As Decimal
  Public Property Y1 As Decimal
  Public Property Index1 As Integer
  Public Property Index2 As Integer

  ' No-argument constructor
  Public Sub New()
  End Sub

  ' Regular parameterized constructor
  Public Sub New(midX As Decimal, midY As Decimal, distance As Decimal, angleDeg As Decimal, x1 As Decimal, y1 As Decimal, index1 As Integer, index2 As Integer)
    Me.MidX = midX
    Me.MidY = midY
    Me.Distance = distance
    Me.AngleDeg = angleDeg
    Me.X1 = x1
    Me.Y1 = y1
    Me.Index1 = index1
    Me.Index2 = index2
  End Sub

  Public Overrides Function ToString() As String
    Return $"PadPair(MidX={MidX}, MidY={MidY}, Dist={Distance}, Angle={AngleDeg}, X1={X1}, Y1={Y1}, Idx1={Index1}, Idx2={Index2})"
  End Function
End Class
