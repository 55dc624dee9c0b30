' Stand-in for SdlDotNet's event loop, over SDL 1.2's events (see Native.vb).
Imports SdlDotNet.Input

Namespace Core
    Public Class TickEventArgs
        Inherits EventArgs
    End Class

    Public Class QuitEventArgs
        Inherits EventArgs
    End Class

    Public NotInheritable Class Events
        Public Shared Property TargetFps As Integer = 30

        Public Shared Event Tick As EventHandler(Of TickEventArgs)
        Public Shared Event KeyboardDown As EventHandler(Of KeyboardEventArgs)
        Public Shared Event MouseButtonDown As EventHandler(Of MouseButtonEventArgs)
        Public Shared Event Quit As EventHandler(Of QuitEventArgs)

        Private Shared quitting As Boolean = False

        ''' <summary>
        ''' SDL's event loop: a key press, a click and the window's closing go to their events, and
        ''' Tick is raised TargetFps times a second. It returns after QuitApplication, and closes
        ''' SDL however it ends, so that nothing of it covers what comes next.
        ''' </summary>
        Public Shared Sub Run()
            Dim sdlEvent As IntPtr = Marshal.AllocHGlobal(64)
            Try
                Do Until quitting
                    Dim frame As Stopwatch = Stopwatch.StartNew
                    Do While Not quitting AndAlso SDL_PollEvent(sdlEvent) = 1
                        Select Case Marshal.ReadByte(sdlEvent)
                            Case SDL_KEYDOWN
                                ' The key's value sits after the type, device, state and scancode.
                                RaiseEvent KeyboardDown(Nothing, New KeyboardEventArgs(CType(Marshal.ReadInt32(sdlEvent, 8), Key)))
                            Case SDL_MOUSEBUTTONDOWN
                                RaiseEvent MouseButtonDown(Nothing, New MouseButtonEventArgs)
                            Case SDL_QUIT_EVENT
                                RaiseEvent Quit(Nothing, New QuitEventArgs)
                        End Select
                    Loop
                    If Not quitting Then
                        RaiseEvent Tick(Nothing, New TickEventArgs)
                        ' Forms shown beside SDL, such as the black screens, are painted here.
                        If Windows.Forms.Application.OpenForms.Count > 0 Then
                            Windows.Forms.Application.DoEvents()
                        End If
                        Threading.Thread.Sleep(CInt(Math.Max(0, 1000 \ TargetFps - frame.ElapsedMilliseconds)))
                    End If
                Loop
            Finally
                Marshal.FreeHGlobal(sdlEvent)
                SDL_Quit()
            End Try
        End Sub

        Public Shared Sub QuitApplication()
            quitting = True
        End Sub
    End Class
End Namespace
