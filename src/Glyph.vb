''' <summary>
''' Spawns a footprint only after Y advances 25 or more past the last spawn: with offset 0, Y=30
''' spawns one (Life 100, Volatility 7 becomes 3) and moves the offset to 30, so Y=40 gets Nothing.
''' </summary>
Public Class glyph
    Inherits glyphbase

    Private last_footprint_offset As Integer = 0

    Property Speed As Integer

    Public Overrides Function spawn_footprint() As Object
        If (Me.Y - Me.last_footprint_offset >= GLYPH_SPRITE_SIZE) Then
            Me.last_footprint_offset = Me.Y

            Return New footprint() With {
                .X = Me.X,
                .Y = Me.Y,
                .Index = Me.Index,
                .Decay = Me.Decay,
                .Life = 100,
                .Volatility = Me.Volatility \ 2
            }
        Else
            Return Nothing
        End If
    End Function

End Class
