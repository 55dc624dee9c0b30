Imports System.Reflection

''' <summary>
''' What the tests share: main's own fields, and the built program started under Mono.
''' </summary>
Module Saver
    Function Field(name As String) As Object
        Return GetType(main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Sub SetField(name As String, value As Object)
        GetType(main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    Function Start(args As String, Optional videoDriver As String = "x11") As Process
        Dim info As New ProcessStartInfo("mono", """" & GetType(main).Assembly.Location & """ " & args) With {.UseShellExecute = False}
        info.EnvironmentVariables("SDL_VIDEODRIVER") = videoDriver
        Return Process.Start(info)
    End Function

    Function Xdotool(args As String) As String
        Using tool = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = tool.StandardOutput.ReadToEnd
            tool.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' The positions and sizes of the windows with that name, once one shows; "" if none does.
    ''' </summary>
    Function WindowGeometry(name As String, Optional seconds As Integer = 20) As String
        For i As Integer = 1 To seconds * 2
            Dim found As String = Xdotool("search --name """ & name & """ getwindowgeometry")
            If found <> "" Then
                Return found
            End If
            Threading.Thread.Sleep(500)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Whether some pixel of the screen's top-left part is of a colour that fits.
    ''' </summary>
    Function ScreenShows(fits As Func(Of Color, Boolean), width As Integer, height As Integer) As Boolean
        Using shot As New Bitmap(width, height), canvas As Graphics = Graphics.FromImage(shot)
            canvas.CopyFromScreen(0, 0, 0, 0, shot.Size)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    If fits(shot.GetPixel(x, y)) Then
                        Return True
                    End If
                Next
            Next
        End Using
        Return False
    End Function

    Sub AssertEndsWithZero(saver As Process)
        Assert.True(saver.WaitForExit(15000), "the program did not end")
        Assert.Equal(0, saver.ExitCode)
    End Sub
End Module
