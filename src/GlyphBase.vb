''' <summary>
''' Base for glyphs and footprints, mapping a sprite index and a position onto a sheet of 25-pixel
''' cells. Index selects the column; row 0 holds the plain sprite and row factor the blurred one, so
''' Index 2 with factor 3 reads the cell at (50, 75). Subclasses define spawn_footprint.
''' </summary>
Public MustInherit Class glyphbase
    Public Const GLYPH_SPRITE_SIZE As Integer = 25

    Property Index As Integer
    Property Decay As Integer
    Property Volatility As Integer

    Property X As Integer
    Property Y As Integer

    Public Function ToDestPoint() As System.Drawing.Point
        Return New System.Drawing.Point(Me.X, Me.Y)
    End Function

    Public Function ToSourceRect() As System.Drawing.Rectangle
        Return New System.Drawing.Rectangle(Index * GLYPH_SPRITE_SIZE, 0, GLYPH_SPRITE_SIZE, GLYPH_SPRITE_SIZE)
    End Function

    Public Function ToBlurSourceRect(Optional factor As Integer = 1) As System.Drawing.Rectangle
        Return New System.Drawing.Rectangle(Me.Index * GLYPH_SPRITE_SIZE, GLYPH_SPRITE_SIZE * factor, GLYPH_SPRITE_SIZE, GLYPH_SPRITE_SIZE)
    End Function

    Public MustOverride Function spawn_footprint() As Object

End Class
