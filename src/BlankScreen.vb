''' <summary>
''' The plain form that main shows, black and borderless, over every screen but the primary one.
''' </summary>
Public Class BlankScreen

End Class
