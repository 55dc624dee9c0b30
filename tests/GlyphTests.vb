''' <summary>
''' Checks glyph and footprint arithmetic directly, with no SDL or loop running.
''' </summary>
Public Class GlyphTests
    <Fact>
    Sub AGlyphLeavesAFootprintEveryFullSpriteHeight()
        Dim falling As New glyph With {.X = 40, .Y = 24, .Index = 7, .Decay = 2, .Volatility = 9}
        Assert.Null(falling.spawn_footprint)
        ' No footprint appears at Y 24; one appears at 25, none at 49 and one at 50, so footprints
        ' fall on every 25th row.
        falling.Y = 25
        Dim print As footprint = falling.spawn_footprint
        ' Position, index and decay carry over; life starts at 100 and volatility is 4, not the
        ' glyph's 9.
        Assert.Equal({40, 25, 7, 2, 100, 4}, {print.X, print.Y, print.Index, print.Decay, print.Life, print.Volatility})
        falling.Y = 49
        Assert.Null(falling.spawn_footprint)
        falling.Y = 50
        Assert.NotNull(falling.spawn_footprint)
        Assert.Null(print.spawn_footprint)
    End Sub

    <Fact>
    Sub AFootprintDiesWhenItsDecayHasSpentItsLife()
        Dim print As New footprint With {.Life = 100, .Decay = 10}
        ' Each IsAlive call spends Decay from Life: 100 falls to 10 over nine calls, and the tenth
        ' reaches 0 and reports dead.
        For i As Integer = 1 To 9
            Assert.True(print.IsAlive)
        Next
        Assert.False(print.IsAlive)
    End Sub

    <Fact>
    Sub SourceRectanglesPickTheColumnByIndexAndTheRowByBlur()
        Dim g As New glyph With {.Index = 3}
        ' Index 3 gives x = 3 × 25 = 75; the blur row with no argument acts as level 1 (y 25), and
        ' level 2 gives y 50.
        Assert.Equal(New Rectangle(75, 0, 25, 25), g.ToSourceRect)
        Assert.Equal(New Rectangle(75, 25, 25, 25), g.ToBlurSourceRect)
        Assert.Equal(New Rectangle(75, 50, 25, 25), g.ToBlurSourceRect(2))
    End Sub
End Class
