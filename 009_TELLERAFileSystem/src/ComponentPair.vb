''' <summary>
''' A serializable record linking two components through IndexA/IndexB and RefDesA/RefDesB, plus
''' Decimal values for Distance, AngleDeg, MidX and MidY. Nothing here computes or checks those
''' values. The parameterless constructor leaves every property at its default, and ToString prints
''' all eight on one line.
''' </summary>
<Serializable()>
Public Class ComponentPair
    Public Property IndexA As Integer
    Public Property IndexB As Integer
    Public Property Distance As Decimal
    Public Property AngleDeg As Decimal
    Public Property MidX As Decimal
    Public Property MidY As Decimal
    Public Property RefDesA As String
    Public Property RefDesB As String

    Public Sub New()
    End Sub

    Public Sub New(indexA As Integer, indexB As Integer, distance As Decimal, angleDeg As Decimal, midX As Decimal, midY As Decimal, refDesA As String, refDesB As String)
      Me.IndexA = indexA
      Me.IndexB = indexB
      Me.Distance = distance
      Me.AngleDeg = angleDeg
      Me.MidX = midX
      Me.MidY = midY
      Me.RefDesA = refDesA
      Me.RefDesB = refDesB
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("ComponentPair(A={0}, B={1}, Dist={2}, Angle={3}, MidX={4}, MidY={5}, RefA={6}, RefB={7})", IndexA, IndexB, Distance, AngleDeg, MidX, MidY, RefDesA, RefDesB)
    End Function
  End Class
