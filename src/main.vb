' A full-screen saver that draws falling glyphs over a scanline background and, between rain
' sessions, types out a terminal message one character at a time. Main reads the arguments, builds
' the surfaces and a stack of machine states, then hands control to SDL's event loop, which calls
' Tick once per frame. Tick acts only on the state at the top of the stack, and temporary modes
' are pushed over STATE_ONLINE and popped back off. Pauses never block: sleep pushes STATE_SLEEP
' with a tick count, and Tick counts it down before the state beneath resumes. The glyph and
' footprint lists, the terminal cursor and the surfaces are module fields shared by Tick and the
' input handlers.
Imports SdlDotNet.Core
Imports SdlDotNet.Input
Imports SdlDotNet.Graphics

Module main
    ''' <summary>
    ''' Built once from the scanline image at screen size; it is the erase source for both screen
    ''' and textlayer.
    ''' </summary>
    Dim background As Surface
    Dim screen As Surface
    Dim glyphmap As Surface
    Dim charmap As Surface
    Dim textlayer As Surface
    Dim debug_info As Surface

    ''' <summary>
    ''' A glyph's Volatility is rng.Next(1,100)\10, so 0..9, and mutate_glyph rolls 1..99 against
    ''' it: volatility 9 changes its index on rolls 1..8, 8 chances in 99.
    ''' </summary>
    Const GLYPH_VOLATILITY_MIN As Integer = 1
    Const GLYPH_VOLATILITY_MAX As Integer = 100
    Const VOLATILITY_RATIO As Integer = 10
    ''' <summary>
    ''' Speed is rng.Next(4,7), so 4..6, and Decay is 7 minus Speed, so 3..1.
    ''' </summary>
    Const GLYPH_SPEED_MIN As Integer = 4
    Const GLYPH_SPEED_MAX As Integer = 7
    Const GLYPH_DECAY_MAX As Integer = 7
    Const FONT_SIZE As Integer = 16
    ''' <summary>
    ''' Glyph indexes are drawn with rng.Next(48), giving 0..47.
    ''' </summary>
    Const GLYPHMAP_ITEMS As Integer = 48
    Const MAX_ONSCREEN_GLYPHS As Integer = 25
    ''' <summary>
    ''' STATE_ONLINE must respawn more than this many glyphs before each respawn rolls for a switch
    ''' to SIGTERM.
    ''' </summary>
    Const MIN_GLYPHS_PER_SESSION As Integer = 1000

    Dim windowed As Boolean = False
    Dim running As Boolean = False

    Dim screen_width As Integer
    Dim screen_height As Integer

    Dim rng As New Random
    Dim footprints As New List(Of footprint)
    Dim glyphs As New List(Of glyph)

    Const TERM_KEYPRESS_DELAY_MIN As Integer = 0
    Const TERM_KEYPRESS_DELAY_MAX As Integer = 2
    ''' <summary>
    ''' A character's position here is its cell in charmap, at x = position * FONT_SIZE; IndexOf
    ''' finds the first match, so '#' always uses its earlier cell.
    ''' </summary>
    Const TERM_CHARS As String = " _.,:->#abcdefghijklmnopqrstuvwxyz0123456789~!@#$%^&*()"
    ''' <summary>
    ''' Also used as the target frame rate, so a sleep(TERM_LINE_PAUSE) of 31 ticks lasts about a
    ''' second.
    ''' </summary>
    Const TERM_LINE_PAUSE As Integer = 30
    ''' <summary>
    ''' Compared with rng.Next(100), so each qualifying respawn switches with a chance of 5 in 100.
    ''' </summary>
    Const TERM_SWITCH_CHANCE As Integer = 5
    Dim term_debug As Boolean = False
    Dim term_cmd As String = ""
    Dim term_cmd_index As Integer = 0
    Dim term_x_offset As Integer = 0
    Dim term_y_offset As Integer = 0
    ''' <summary>
    ''' In these strings '&gt;' moves the cursor to the start of the next row and pauses, '&lt;'
    ''' pauses without moving, and every other character advances one cell.
    ''' </summary>
    Dim term_commands As String() = {">Call trans opt: received 2-19-98 13:24:18 REC:Log>Trace program running>(312) 555 0690>",
    ">Call trans opt: received 9-18-99 14:32:21 REC:Log>WARNING: carrier anomaly>Trace program: running...<System Failure<",
    ">init shell>data port forwarding via secure tunnel>comms linked>",
    ">tx signal out :: rx data in :: linking pipes>",
    ">received secure message>piping decryptor chain>enter passphrase<**********<accepted. rotating salt keys< logic state machine error<",
    ">loading kernel...>building modules...>linking data nodes :: builing mesh map>anomaly found!<",
    ">loading rainbow table...< done>decrypting data strea...<done>error: data integrity failed :: data tampering detected!<",
    ">uplink established :: requesting xfer>host integrity compromised :: damaged link unmounted<",
    ">mounting secure data streams...<done>xfering data...<15K nodes...<217K nodes...<756K nodes tx>synching streams :: closing mountpoints<goodbye...<"}
    Dim term_font As Font

    ''' <summary>
    ''' Set by sleep and counted down by Tick while STATE_SLEEP is on top.
    ''' </summary>
    Dim sleep_time As Integer = 0
    Dim glyphs_spawned As Integer = 0

    Enum MACHINE_STATES
        STATE_TERMINAL
        STATE_SIGTERM
        STATE_ONLINE
        STATE_SLEEP
    End Enum
    ''' <summary>
    ''' STATE_ONLINE is pushed first and stays at the bottom, because the P key never pops the last
    ''' entry.
    ''' </summary>
    Dim machinestate As New Stack(Of MACHINE_STATES)

    ''' <summary>
    ''' Nothing runs unless "/s" was given; any other invocation returns at once.
    ''' </summary>
    <STAThread()>
    Sub Main()
        'Command line Logic
        process_args()
        If Not running Then
            Exit Sub
        End If



        ' Any exception from setup or the event loop is shown as text in an ErrorScreen form.
        Try

        ' multiscreen mode
        If Not windowed Then
            ' In full-screen mode every non-primary display is covered by a borderless black form
            ' matching its bounds.
            For Each display As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If Not display.Primary     ' if the screen isn't primary, display the blank screen form
                    Dim form As System.Windows.Forms.Form
                    form = New BlankScreen()
                    form.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                    form.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    form.BackColor = Color.Black
                    form.Left = display.Bounds.Left
                    form.Top = display.Bounds.Top
                    form.Width = display.Bounds.Width
                    form.Height = display.Bounds.Height
                    form.Show()
                End If
            Next
        End If

            'SDL.net Logic Main Entry
            'Initialization Zone
            Dim av_modes() As System.Drawing.Size = Video.ListModes
            ' With no listed modes the primary screen's size is used; otherwise the list is
            ' reversed and the mode that was last in it is taken.
            If av_modes.Length = 0 Then
                screen_width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                screen_height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            Else
                Array.Reverse(av_modes)
                screen_width = av_modes(0).Width
                screen_height = av_modes(0).Height
            End If

            ' Windowed mode overrides the detected size with a fixed 640x200.
            If windowed Then
                screen_width = 640
                screen_height = 200
            End If

            background = New Surface(screen_width, screen_height)
            background.Blit(New Surface(My.Resources.scanline_monitor), New System.Drawing.Rectangle(0, 0, screen_width, screen_height))
            glyphmap = New Surface(My.Resources.glyphmap)
            fill_glyphs()

            ' The first message is always the first entry; later ones are picked at random.
            Set_Term_Command(0)

            ' Must run before reset_terminal, because it creates the textlayer that reset erases.
            buildcharmap(Color.Lime)
            reset_terminal()

            ' TERMINAL sits above ONLINE, so the message is typed before the rain begins.
            machinestate.Push(MACHINE_STATES.STATE_ONLINE)
            machinestate.Push(MACHINE_STATES.STATE_TERMINAL)

            term_font = New Font(My.Resources.bitwise, 12)
            ' The full-screen flag is the inverse of windowed.
            screen = Video.SetVideoMode(screen_width, screen_height, False, False, Not windowed)
            Mouse.ShowCursor = False
            Events.TargetFps = TERM_LINE_PAUSE

            Video.WindowCaption = "Blue Pill, Red Pill"
            AddHandler Events.Tick, AddressOf Tick
            AddHandler Events.KeyboardDown, AddressOf Kbdown
            AddHandler Events.MouseButtonDown, AddressOf Mouseydown
            AddHandler Events.Quit, AddressOf Quit
            Events.Run()
        Catch ex As Exception
            Dim errscrn As New ErrorScreen
            errscrn.Text = ex.ToString
            System.Windows.Forms.Application.Run(errscrn)
        End Try
    End Sub

    ''' <summary>
    ''' Adds 25 new glyphs; called at start-up and when a SIGTERM session has drained both lists.
    ''' </summary>
    Sub fill_glyphs()
        For i As Integer = 1 To MAX_ONSCREEN_GLYPHS
            glyphs.Add(create_glyph)
        Next
    End Sub

    ''' <summary>
    ''' Moves the cursor to the top-left and paints background over textlayer, so textlayer must
    ''' already exist.
    ''' </summary>
    Sub reset_terminal()
        term_cmd_index = 0
        term_x_offset = 0
        term_y_offset = 0
        textlayer.Erase(New System.Drawing.Rectangle(0, 0, screen_width, screen_height), background)
    End Sub

    ''' <summary>
    ''' Renders each TERM_CHARS character into its own 16-pixel-wide, 32-pixel-high cell of one
    ''' strip, and recreates textlayer at screen size.
    ''' </summary>
    Sub buildcharmap(ByVal textcolor As System.Drawing.Color)
        textlayer = New Surface(screen_width, screen_height)
        textlayer.Transparent = True
        charmap = New Surface(FONT_SIZE * TERM_CHARS.Length, 32)
        charmap.Transparent = True

        Dim charstamps As Integer = 0
        Dim termfont As New Font(My.Resources.bitwise, FONT_SIZE)
        Dim char_val As Char

        For Each char_val In TERM_CHARS
            charmap.Blit(termfont.Render(char_val, textcolor, True), New System.Drawing.Point(charstamps * FONT_SIZE, 0))
            charstamps += 1
        Next
        termfont.Close()
    End Sub

    ''' <summary>
    ''' "/s" enables running and "--window" selects windowed mode; other arguments are ignored.
    ''' </summary>
    Sub process_args()
        For Each arg In My.Application.CommandLineArgs
            If arg = "--window" Then
                windowed = True
            End If
            If arg = "/s" Then
                running = True
            End If
        Next
    End Sub

    Sub Quit(ByVal sender As Object, ByVal e As QuitEventArgs)
        term_font.Dispose()
        Events.QuitApplication()
    End Sub

    ''' <summary>
    ''' Erases the screen to the background each frame, then works from the state on top of the
    ''' stack.
    ''' </summary>
    Sub Tick(ByVal sender As Object, ByVal e As TickEventArgs)
        'blit backgound to screen
        screen.Erase(New System.Drawing.Rectangle(0, 0, screen_width, screen_height), background)

        Dim current_state As MACHINE_STATES = machinestate.Peek
        'blit glyphs to screen and apply mutation
        Select Case current_state
            Case MACHINE_STATES.STATE_ONLINE, MACHINE_STATES.STATE_SIGTERM
                ' The loop bound is fixed at entry while the list shrinks, so the Count check
                ' skips stale indexes, and stepping the index back after RemoveAt revisits the
                ' item that slid into the slot: removing item 2 of 5 makes the next pass read the
                ' former item 3.
                For index_fp As Integer = 0 To footprints.Count - 1
                    If index_fp < footprints.Count Then
                        Dim loopfp As footprint = footprints.Item(index_fp)
                        'mutate glyph and decide whether to spawn footprints
                        mutate_glyph(loopfp)
                        If loopfp.IsAlive = True Then
                            'Draw glyph to the screen
                            screen.Blit(glyphmap, loopfp.ToDestPoint, loopfp.ToBlurSourceRect(1))
                        Else
                            'check for removed glyphs
                            footprints.RemoveAt(index_fp)
                            index_fp = index_fp - 1
                        End If 'decay
                    End If 'check to see if the glyph still exists
                Next 'fp
                ' Same removal pattern as the footprint loop; each glyph is drawn from its blur
                ' source rect and then from its normal source rect at the same point, and
                ' footprints it spawns are first drawn next tick.
                For index_glyph As Integer = 0 To glyphs.Count - 1
                    If index_glyph < glyphs.Count Then
                        Dim loopglyph = glyphs.Item(index_glyph)
                        'mutate glyph and decide whether to spawn footprints
                        mutate_glyph(loopglyph)
                        'update position
                        loopglyph.Y += loopglyph.Speed
                        'Draw the glyph footprint
                        screen.Blit(glyphmap, loopglyph.ToDestPoint, loopglyph.ToBlurSourceRect(1))
                        'Draw glyph to the screen
                        screen.Blit(glyphmap, loopglyph.ToDestPoint, loopglyph.ToSourceRect)
                        'check for off-screen glyphs
                        If loopglyph.Y > screen_height Then
                            glyphs.RemoveAt(index_glyph)
                            index_glyph -= 1
                            ' Only STATE_ONLINE replaces a glyph that left the bottom, keeping the
                            ' count at 25; under SIGTERM nothing is replaced, so the rain drains
                            ' away.
                            If current_state = MACHINE_STATES.STATE_ONLINE Then
                                glyphs.Add(create_glyph)
                                If glyphs_spawned > MIN_GLYPHS_PER_SESSION Then
                                    If rng.Next(GLYPH_VOLATILITY_MAX) < TERM_SWITCH_CHANCE Then
                                        glyphs_spawned = 0
                                        machinestate.Push(MACHINE_STATES.STATE_SIGTERM)
                                    End If
                                End If
                                glyphs_spawned += 1
                            End If
                        End If
                    End If
                Next 'glyph
                ' Once a SIGTERM session is empty, the rain is refilled, a random message is
                ' queued, and a 200-tick sleep is pushed over TERMINAL, giving 201 blank ticks,
                ' about 6.7 seconds at 30 fps, before typing starts.
                If glyphs.Count = 0 And footprints.Count = 0 Then
                    If current_state = MACHINE_STATES.STATE_SIGTERM Then
                        fill_glyphs()
                        machinestate.Pop()
                        Set_Term_Command(-1)
                        machinestate.Push(MACHINE_STATES.STATE_TERMINAL)
                        sleep(200)
                    End If
                End If

                ' The overlay is re-rendered each tick, and the previous surface is disposed
                ' before being replaced.
                If term_debug Then
                    If Not IsNothing(debug_info) Then debug_info.Dispose()
                    debug_info = term_font.Render(String.Format("MACHINE_{0} # GLYPHS: {1} # SPAWNED: {2}/{3}", machinestate.Peek.ToString, glyphs.Count,
                                                  glyphs_spawned, MIN_GLYPHS_PER_SESSION), Color.Yellow, Color.Blue)
                End If 'debug visual alert

                update_screen()
            ' This branch never calls update_screen, so the last shown frame stays visible for the
            ' whole pause.
            Case MACHINE_STATES.STATE_SLEEP
                sleep_time -= 1
                ' sleep(n) keeps this state on top for n+1 ticks before the state beneath resumes.
                If sleep_time < 0 Then
                    machinestate.Pop()
                End If

            Case MACHINE_STATES.STATE_TERMINAL

                'blit cmd line
                If term_debug Then
                    If Not IsNothing(debug_info) Then debug_info.Dispose()
                    debug_info = term_font.Render(String.Format("MACHINE_{0} # CODE_POS: {1}/{2}", machinestate.Peek.ToString,
                                                                term_cmd_index, term_cmd.Length), Color.Lime, Color.Blue)
                End If

                ' One character is typed per tick; the cell right of the cursor, where the last
                ' underscore was drawn, is erased before the cursor moves.
                If term_cmd_index < term_cmd.Length Then
                    'clear line pos
                    textlayer.Erase(New System.Drawing.Rectangle(term_x_offset + FONT_SIZE, term_y_offset, FONT_SIZE, 32), background)
                    Dim current_char As Char = Char.ToLowerInvariant(term_cmd(term_cmd_index))
                    'blit char
                    Dim charid As Integer = TERM_CHARS.IndexOf(current_char)
                    ' The '>' itself is then drawn at x = 0 of the new row as a prompt, and
                    ' ordinary characters start at x = 16.
                    If current_char = ">" Then
                        term_x_offset = 0
                        term_y_offset += FONT_SIZE
                        sleep(TERM_LINE_PAUSE)
                    ElseIf current_char = "<" Then
                        sleep(TERM_LINE_PAUSE)
                    Else
                        term_x_offset += FONT_SIZE ' x offset </>
                        ' rng.Next(0,2) gives 0 or 1, so each keystroke pauses 1 or 2 ticks.
                        sleep(rng.Next(TERM_KEYPRESS_DELAY_MIN, TERM_KEYPRESS_DELAY_MAX))
                    End If 'control code chars
                    textlayer.Blit(charmap, New System.Drawing.Point(term_x_offset, term_y_offset), New System.Drawing.Rectangle(charid * FONT_SIZE, 0, FONT_SIZE, 32))
                    'blit _
                    textlayer.Blit(charmap, New System.Drawing.Point(term_x_offset + FONT_SIZE, term_y_offset), New System.Drawing.Rectangle(TERM_CHARS.IndexOf("_"c) * FONT_SIZE, 0, FONT_SIZE, 32))
                    term_cmd_index += 1
                    screen.Blit(textlayer, New System.Drawing.Point(0, 0))
                    update_screen()
                Else
                    ' The message is finished: TERMINAL is popped and the pause is pushed after
                    ' it, so the pause runs before the state beneath.
                    reset_terminal()
                    machinestate.Pop()
                    sleep(TERM_LINE_PAUSE)
                End If 'output line

        End Select

    End Sub

    ''' <summary>
    ''' Draws the debug overlay when enabled, then presents the frame.
    ''' </summary>
    Sub update_screen()
        If term_debug Then
            screen.Blit(debug_info)
        End If
        screen.Update()
    End Sub

    ''' <summary>
    ''' There is one shared counter, so a second sleep overwrites the first, and only the topmost
    ''' sleep is counted down.
    ''' </summary>
    Sub sleep(ByVal ticks As Integer)
        sleep_time = ticks
        machinestate.Push(MACHINE_STATES.STATE_SLEEP)
    End Sub

    Sub Kbdown(ByVal sender As Object, ByVal e As KeyboardEventArgs)
        Select Case e.Key
            '-sigterm-
            Case Key.T
                ' T only starts SIGTERM from STATE_ONLINE, so it is ignored during typing, pauses
                ' or an existing drain.
                If machinestate.Peek = MACHINE_STATES.STATE_ONLINE Then
                    machinestate.Push(MACHINE_STATES.STATE_SIGTERM)
                End If
            Case Key.P
                ' P drops whatever is on top, such as cutting a pause short, but never the last
                ' entry.
                If machinestate.Count > 1 Then
                    ' A message ended early is cleared, as a finished one is, so the next starts afresh.
                    If machinestate.Pop() = MACHINE_STATES.STATE_TERMINAL Then reset_terminal()
                End If
            Case Key.D
                ' Rendered before toggling so an overlay surface exists the moment debug turns on;
                ' Tick re-renders it from then on.
                If Not IsNothing(debug_info) Then debug_info.Dispose()
                debug_info = term_font.Render(String.Format("machine state:{0}\nglyphs:{1}\nspawned:{2}".Replace("\n", vbCrLf),
                                                            machinestate.Peek.ToString, glyphs.Count, glyphs_spawned), Color.Yellow, Color.Blue)
                term_debug = Not term_debug
            Case Else
                ' Any key other than T, P or D ends the program.
                Events.QuitApplication()
        End Select
    End Sub

    ''' <summary>
    ''' Any mouse button ends the program.
    ''' </summary>
    Sub Mouseydown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Events.QuitApplication()
    End Sub

#Region "glyph mutation"
    ''' <summary>
    ''' X is anywhere across the width and Y is 0 or above the top by up to screen_height-1: at
    ''' height 200, a speed-4 glyph can take about 50 ticks to appear, which staggers arrivals.
    ''' </summary>
    Function create_glyph() As glyph
        Dim glyph As New glyph
        With glyph
            .X = rng.Next(screen_width)
            .Y = -rng.Next(screen_height)
            .Speed = rng.Next(GLYPH_SPEED_MIN, GLYPH_SPEED_MAX)
            .Volatility = rng.Next(GLYPH_VOLATILITY_MIN, GLYPH_VOLATILITY_MAX) \ VOLATILITY_RATIO
            .Index = rng.Next(GLYPHMAP_ITEMS)
            .Decay = GLYPH_DECAY_MAX - .Speed
        End With
        Return glyph
    End Function

    ''' <summary>
    ''' Each call rolls once for an index change, then asks the glyph for a footprint and adds any
    ''' non-null one to the shared list.
    ''' </summary>
    Sub mutate_glyph(ByVal g As glyphbase)
        Dim mutation_chance As Integer = rng.Next(GLYPH_VOLATILITY_MIN, GLYPH_VOLATILITY_MAX)
        If g.Volatility > mutation_chance Then
            g.Index = rng.Next(GLYPHMAP_ITEMS)
        End If
        Dim footie = g.spawn_footprint
        If Not IsNothing(footie) Then
            footprints.Add(footie)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' -1, the default, picks uniformly from all messages; any other value is used as an index
    ''' directly.
    ''' </summary>
    Sub Set_Term_Command(Optional ByVal index As Integer = -1)
        If index = -1 Then
            term_cmd = term_commands(rng.Next(0, term_commands.Length))
        Else
            term_cmd = term_commands(index)
        End If
    End Sub
End Module
