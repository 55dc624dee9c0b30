Imports System.Windows.Forms

''' <summary>
''' The jobs that need the whole program: the built exe started under Mono on the X display, which
''' has two screens, and driven with xdotool.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' The saver's window is found by this title through xdotool.
    ''' </summary>
    Const CAPTION As String = "Blue Pill, Red Pill"

    <Fact>
    Sub Job1_FullScreenSaverBlanksTheOtherScreens()
        ' /s alone runs the full-screen saver.
        Using saver As Process = Start("/s")
            Dim primary As Rectangle = Screen.PrimaryScreen.Bounds
            ' The saver's window covers the primary screen, and the display must have at least one
            ' other screen.
            Assert.Contains($"Geometry: {primary.Width}x{primary.Height}", WindowGeometry(CAPTION))
            Dim others = Screen.AllScreens.Where(Function(display) Not display.Primary).ToArray
            Assert.NotEmpty(others)
            Dim blanks As String = WindowGeometry("BlankScreen")
            For Each display In others
                ' xdotool prints a Position and Geometry for each BlankScreen window; the space
                ' after Y keeps a Y of 0 from matching a longer number such as 05.
                Assert.Contains($"Position: {display.Bounds.X},{display.Bounds.Y} ", blanks)
                Assert.Contains($"Geometry: {display.Bounds.Width}x{display.Bounds.Height}", blanks)
            Next
            ' A key ends the saver, which must exit with code 0.
            Xdotool("mousemove 10 10 key x")
            AssertEndsWithZero(saver)
        End Using
    End Sub

    <Fact>
    Sub Job2_WindowedSaverTypesInLimeInItsWindow()
        ' --window gives a 640x200 window; the screen's top-left 640x200 is then sampled every
        ' half second, up to ten seconds, for lime text.
        Using saver As Process = Start("--window /s")
            Assert.Contains("Geometry: 640x200", WindowGeometry(CAPTION))
            Dim lime = Function(pixel As Color) pixel.G > 200 AndAlso pixel.R < 60 AndAlso pixel.B < 60
            Dim typed As Boolean = False
            For i As Integer = 1 To 20
                Threading.Thread.Sleep(500)
                typed = ScreenShows(lime, 640, 200)
                If typed Then
                    Exit For
                End If
            Next
            Assert.True(typed, "no lime text in the window")
            ' No BlankScreen may show in windowed mode, checked for one second only.
            Assert.Equal("", WindowGeometry("BlankScreen", 1))
            Xdotool("mousemove 10 10 key x")
            AssertEndsWithZero(saver)
        End Using
    End Sub

    <Fact>
    Sub Job3_WithoutSlashSNoSaverStarts()
        ' Without /s, each of these must exit with code 0 with no key pressed.
        For Each args In {"", "--window", "/c"}
            Using saver As Process = Start(args)
                AssertEndsWithZero(saver)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Keys are tried by the jobs above. SDL turns SIGTERM into the same quit event as the
    ''' window's closing.
    ''' </summary>
    <Fact>
    Sub Job9_AClickOrClosingTheWindowEndsTheProgram()
        For Each ending In {"click", "close"}
            ' The arguments in the other order than Job2 still start the windowed saver.
            Using saver As Process = Start("/s --window")
                Assert.NotEqual("", WindowGeometry(CAPTION))
                If ending = "click" Then
                    Xdotool("mousemove 10 10 click 1")
                Else
                    Process.Start("kill", "-TERM " & saver.Id).WaitForExit()
                End If
                AssertEndsWithZero(saver)
            End Using
        Next
    End Sub

    <Fact>
    Sub Job10_AnErrorShowsOnTheErrorScreenUntilAKey()
        ' The driver none gives SDL no video device, so start-up fails and the error window is
        ' found by SDL's error text as its title.
        Using saver As Process = Start("/s --window", "none")
            Assert.NotEqual("", WindowGeometry("No available video device"))
            Threading.Thread.Sleep(1000)
            ' After a second, red text must show within the top-left 300x20; the key a then ends
            ' the program with code 0.
            Assert.True(ScreenShows(Function(pixel) pixel.R > 200 AndAlso pixel.G < 60, 300, 20), "no red text at the top-left")
            Xdotool("mousemove 10 10 key a")
            AssertEndsWithZero(saver)
        End Using
    End Sub
End Class
