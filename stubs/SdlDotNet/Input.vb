' Stand-in for SdlDotNet's input: the keys, the mouse cursor and the event data of key presses and
' clicks, over SDL 1.2 (see Native.vb).
Namespace Input
    ''' <summary>
    ''' SDL's own key values; the keys not named here arrive with their values all the same.
    ''' </summary>
    Public Enum Key
        D = 100
        P = 112
        T = 116
    End Enum

    Public NotInheritable Class Mouse
        Public Shared WriteOnly Property ShowCursor As Boolean
            Set(value As Boolean)
                SDL_ShowCursor(If(value, 1, 0))
            End Set
        End Property
    End Class

    Public Class KeyboardEventArgs
        Inherits EventArgs

        Public Sub New(key As Key)
            Me.Key = key
        End Sub

        Public ReadOnly Property Key As Key
    End Class

    Public Class MouseButtonEventArgs
        Inherits EventArgs
    End Class
End Namespace
