Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub CellHoldsItsPoints()
        Dim c As New TELLERAFileSystem.CellPatternInfo With {.Row = 1, .Col = 2}
        Assert.Equal(2, c.Col)
    End Sub
End Class
