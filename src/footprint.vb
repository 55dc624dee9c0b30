''' <summary>
''' A fading trace whose IsAlive subtracts Decay from Life on every call, and which spawns no
''' footprints itself.
''' </summary>
Public Class footprint
    Inherits glyphbase

    Property Life As Integer


    Public Function IsAlive() As Boolean
        Life = Life - Decay
        Return Life > 0
    End Function

    Public Overrides Function spawn_footprint() As Object
        Return Nothing
    End Function
End Class
