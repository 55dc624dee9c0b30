Imports bluepillredpill.main.MACHINE_STATES

''' <summary>
''' Starts the program's own Main once, windowed on SDL's dummy video driver, and holds its loop at
''' the first tick, so that the tests drive Tick and Kbdown themselves, a tick at a time.
''' </summary>
Public Class HeldSaver
    Implements IDisposable

    ''' <summary>
    ''' Main's state stack as it stood at the first tick, top first, as Stack.ToArray gives it.
    ''' </summary>
    Friend ReadOnly StartStates As main.MACHINE_STATES()
    Public ReadOnly StartMessage As String
    ''' <summary>
    ''' Set by Hold once the loop's first Tick arrives; the constructor waits on it.
    ''' </summary>
    Private ReadOnly held As New Threading.ManualResetEventSlim
    ''' <summary>
    ''' Keeps the loop thread parked inside its first Tick until Dispose sets it.
    ''' </summary>
    Private ReadOnly release As New Threading.ManualResetEventSlim
    ''' <summary>
    ''' A background thread, so a loop that never ends cannot keep the test process alive.
    ''' </summary>
    Private ReadOnly loopThread As New Threading.Thread(AddressOf main.Main) With {.IsBackground = True}

    Public Sub New()
        ' The dummy driver lets SDL open its window with no display.
        Environment.SetEnvironmentVariable("SDL_VIDEODRIVER", "dummy")
        SetField("running", True)
        SetField("windowed", True)
        ' The handler goes on before the thread starts, so the very first Tick is caught.
        AddHandler Events.Tick, AddressOf Hold
        loopThread.Start()
        ' Up to a minute for Main to set up SDL and reach its loop; past that the fixture fails
        ' instead of hanging.
        If Not held.Wait(60000) Then
            Throw New TimeoutException("Main did not reach its loop")
        End If
        StartStates = CType(Field("machinestate"), Stack(Of main.MACHINE_STATES)).ToArray
        StartMessage = Field("term_cmd")
    End Sub

    Private Sub Hold(sender As Object, e As TickEventArgs)
        ' Removed first, so no later Tick of the loop blocks again.
        RemoveHandler Events.Tick, AddressOf Hold
        held.Set()
        ' The loop thread waits here, inside Events.Run's RaiseEvent, so the tests' own calls to
        ' main.Tick never run beside a loop tick.
        release.Wait()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Quitting is set before the release, so once Hold returns, Run finishes that frame,
        ' leaves its loop and frees SDL in its Finally, rather than ticking on.
        Events.QuitApplication()
        release.Set()
        loopThread.Join(10000)
    End Sub
End Class

Public Class LoopTests
    Implements IClassFixture(Of HeldSaver)

    Private ReadOnly saver As HeldSaver
    ''' <summary>
    ''' Fetched once by reflection: these are the very collections main keeps, so clearing or
    ''' pushing here changes main's state.
    ''' </summary>
    Private ReadOnly states As Stack(Of main.MACHINE_STATES) = Field("machinestate")
    Private ReadOnly glyphs As List(Of glyph) = Field("glyphs")
    Private ReadOnly footprints As List(Of footprint) = Field("footprints")
    Private ReadOnly messages As String() = Field("term_commands")

    Sub New(saver As HeldSaver)
        Me.saver = saver
    End Sub

    ''' <summary>
    ''' Lays the state stack, bottom first, over a new shower of glyphs.
    ''' </summary>
    Private Sub StartIn(ParamArray stack As main.MACHINE_STATES())
        states.Clear()
        ' Pushing in argument order leaves the last argument on top; ToArray gives them back top
        ' first, which is why the asserts list the top state first.
        For Each state In stack
            states.Push(state)
        Next
        glyphs.Clear()
        footprints.Clear()
        main.fill_glyphs()
        ' Zeroed because the drain becomes possible only past 1000 spawns, as
        ' DrainComesByChanceOnlyAfterMoreThan1000Spawns shows.
        SetField("glyphs_spawned", 0)
    End Sub

    Private Sub Tick(Optional times As Integer = 1)
        For i As Integer = 1 To times
            ' Calls main's handler directly on the test thread while the loop thread stays parked
            ' in Hold; sender and arguments are Nothing.
            main.Tick(Nothing, Nothing)
        Next
    End Sub

    Private Sub TickWhile(state As main.MACHINE_STATES)
        Dim ticks As Integer = 0
        ' Ticks until the top state changes, failing after 5000 ticks instead of hanging on a
        ' state that never ends.
        Do While states.Peek = state
            Tick()
            ticks += 1
            Assert.True(ticks < 5000, "stuck in " & state.ToString)
        Loop
    End Sub

    Private Sub Press(key As Key)
        ' Key presses go straight to main's handler, as Events would raise them.
        main.Kbdown(Nothing, New KeyboardEventArgs(key))
    End Sub

    <Fact>
    Sub Job4_TheFirstMessageIsTypedACharacterATickThenClearedAndPaused()
        ' At start the terminal sits over the rain, and the first message is already chosen.
        Assert.Equal({STATE_TERMINAL, STATE_ONLINE}, saver.StartStates)
        Assert.Equal(messages(0), saver.StartMessage)
        StartIn(STATE_ONLINE, STATE_TERMINAL)
        ' Message 0 is set and the terminal reset so typing starts again from its first character.
        main.Set_Term_Command(0)
        main.reset_terminal()
        ' Each typed character is followed by a sleep, 30 ticks after '<' or '>' and 0 or 1
        ' otherwise; TickWhile spends that sleep before the next character.
        For typed As Integer = 1 To messages(0).Length
            TickWhile(STATE_SLEEP)
            Tick()
            Assert.Equal(typed, Field("term_cmd_index"))
            Assert.Equal(STATE_SLEEP, states.Peek)
            If "<>".Contains(messages(0)(typed - 1)) Then
                Assert.Equal(30, Field("sleep_time"))
            Else
                Assert.InRange(CInt(Field("sleep_time")), 0, 1)
            End If
        Next
        ' After the last character one more tick resets the index to 0, pops the terminal and
        ' sleeps 30 over the rain.
        TickWhile(STATE_SLEEP)
        Tick()
        Assert.Equal(0, Field("term_cmd_index"))
        Assert.Equal({STATE_SLEEP, STATE_ONLINE}, states.ToArray)
        Assert.Equal(30, Field("sleep_time"))
    End Sub

    <Fact>
    Sub Job5_GlyphsFallLeaveFootprintsAndAreReplacedAboveTheScreen()
        StartIn(STATE_ONLINE)
        Dim leaving As glyph = glyphs(0)
        ' A glyph moved to Y 200 is gone after one tick and replaced, so the count stays 25 and
        ' one spawn is counted.
        leaving.Y = 200
        Tick()
        Assert.DoesNotContain(leaving, glyphs)
        Assert.Equal(25, glyphs.Count)
        Assert.Equal(1, Field("glyphs_spawned"))
        ' Y − Speed <= 0 means the new glyph lies within one step of the top edge, or above it.
        Assert.True(glyphs.Last.Y - glyphs.Last.Speed <= 0, "the new glyph begins below the top")
        Tick(60)
        Assert.Equal(25, glyphs.Count)
        Assert.NotEmpty(footprints)
        Assert.All(glyphs, Sub(g) Assert.InRange(g.Speed, 4, 6))
    End Sub

    <Fact>
    Sub Job6_TDrainsTheRainThenPausesTypesAMessageAndRainsAgain()
        StartIn(STATE_ONLINE)
        ' T from the rain pushes the drain state, during which nothing is spawned.
        Press(Key.T)
        Assert.Equal(STATE_SIGTERM, states.Peek)
        TickWhile(STATE_SIGTERM)
        Assert.Equal(0, Field("glyphs_spawned"))
        Assert.Empty(footprints)
        Assert.Equal(25, glyphs.Count)
        ' Once drained, footprints are gone, 25 glyphs are back, and a 200-tick sleep sits over a
        ' terminal over the rain.
        Assert.Equal({STATE_SLEEP, STATE_TERMINAL, STATE_ONLINE}, states.ToArray)
        Assert.Equal(200, Field("sleep_time"))
        TickWhile(STATE_SLEEP)
        Assert.Equal(STATE_TERMINAL, states.Peek)
        Assert.Contains(Field("term_cmd"), messages)
        ' The terminal types one of the messages; ticking goes on until only the rain is left,
        ' failing if the index ever reaches 200.
        Do Until states.Count = 1
            Tick()
            Assert.True(Field("term_cmd_index") < 200, "the message never ends")
        Loop
        Assert.Equal(STATE_ONLINE, states.Peek)
    End Sub

    <Fact>
    Sub DrainComesByChanceOnlyAfterMoreThan1000Spawns()
        StartIn(STATE_ONLINE)
        ' With the count zeroed, 500 ticks never leave the rain.
        Tick(500)
        Assert.Equal({STATE_ONLINE}, states.ToArray)
        ' Past 1000 spawns the drain comes on some later tick, and by then the count lies from 1
        ' to 25, so it did not stay past 1000.
        SetField("glyphs_spawned", 1001)
        TickWhile(STATE_ONLINE)
        Assert.Equal(STATE_SIGTERM, states.Peek)
        Assert.InRange(CInt(Field("glyphs_spawned")), 1, 25)
    End Sub

    <Fact>
    Sub Job7_PEndsTheCurrentStateButNeverTheRain()
        ' P pops the top state but never the rain: drain over rain gives rain; from sleep,
        ' terminal, rain one P reaches the terminal and two more leave only the rain, the last one
        ' doing nothing.
        StartIn(STATE_ONLINE, STATE_SIGTERM)
        Press(Key.P)
        Assert.Equal({STATE_ONLINE}, states.ToArray)
        StartIn(STATE_ONLINE, STATE_TERMINAL, STATE_SLEEP)
        Press(Key.P)
        Assert.Equal(STATE_TERMINAL, states.Peek)
        Press(Key.P)
        Press(Key.P)
        Assert.Equal({STATE_ONLINE}, states.ToArray)
    End Sub

    <Fact>
    Sub TDrainsOnlyFromTheRain()
        For Each current In {STATE_TERMINAL, STATE_SIGTERM, STATE_SLEEP}
            ' T changes nothing when terminal, drain or sleep is on top.
            StartIn(STATE_ONLINE, current)
            Press(Key.T)
            Assert.Equal({current, STATE_ONLINE}, states.ToArray)
        Next
    End Sub

    <Fact>
    Sub SleepOfNHoldsNPlusOneTicks()
        StartIn(STATE_ONLINE)
        ' sleep(3) pushes the sleep state; three ticks leave it on top and the fourth pops it, so
        ' a sleep of N lasts N+1 ticks.
        main.sleep(3)
        Tick(3)
        Assert.Equal(STATE_SLEEP, states.Peek)
        Tick()
        Assert.Equal({STATE_ONLINE}, states.ToArray)
    End Sub

    <Fact>
    Sub Job8_DTogglesTheDebugLineThatEachStateRefreshes()
        ' Debug starts off so each first D press is known to turn it on; the second press turns it
        ' off again for the next state.
        SetField("term_debug", False)
        For Each current In {STATE_ONLINE, STATE_TERMINAL}
            StartIn(STATE_ONLINE, current)
            Press(Key.D)
            Assert.True(Field("term_debug"))
            ' While debug is on, each state's tick replaces debug_info with a new object, checked
            ' by reference.
            Dim shown As Object = Field("debug_info")
            Tick()
            Assert.NotSame(shown, Field("debug_info"))
            Press(Key.D)
            Assert.False(Field("term_debug"))
        Next
    End Sub

    <Fact>
    Sub GlyphsMutateByTheirVolatility()
        ' A volatility of 1 leaves the index at 5 over 500 calls, while 9 changes it at least
        ' once.
        Dim steady As New glyph With {.Volatility = 1, .Index = 5}
        Dim restless As New glyph With {.Volatility = 9, .Index = 5}
        Dim seen As New HashSet(Of Integer)
        For i As Integer = 1 To 500
            main.mutate_glyph(steady)
            main.mutate_glyph(restless)
            seen.Add(restless.Index)
        Next
        Assert.Equal(5, steady.Index)
        Assert.True(seen.Count > 1, "a volatile glyph never changed")
    End Sub
End Class
