' Stand-in for SdlDotNet, which no registry serves: a small replacement with only the members that
' src/main.vb calls. This file holds the calls into Debian's native SDL 1.2 (libsdl1.2debian) and
' SDL_ttf (libsdl-ttf2.0-0) that the replacement hands its work on to.
Friend Module Native
    Friend Const SDL_INIT_VIDEO As UInteger = &H20UI
    Friend Const SDL_OPENGL As UInteger = &H2UI
    Friend Const SDL_RESIZABLE As UInteger = &H10UI
    Friend Const SDL_SRCCOLORKEY As UInteger = &H1000UI
    Friend Const SDL_FULLSCREEN As UInteger = &H80000000UI
    Friend Const SDL_KEYDOWN As Byte = 2
    Friend Const SDL_MOUSEBUTTONDOWN As Byte = 5
    Friend Const SDL_QUIT_EVENT As Byte = 12

    ''' <summary>
    ''' SDL clips a blit's rectangles to its surfaces, so the largest size stands for "all of it".
    ''' </summary>
    Friend Structure SDL_Rect
        Public X, Y As Short
        Public W, H As UShort

        Sub New(x As Integer, y As Integer, Optional w As Integer = UShort.MaxValue, Optional h As Integer = UShort.MaxValue)
            Me.X = CShort(x)
            Me.Y = CShort(y)
            Me.W = CUShort(w)
            Me.H = CUShort(h)
        End Sub
    End Structure

    Declare Function SDL_Init Lib "libSDL-1.2.so.0" (flags As UInteger) As Integer
    Declare Function SDL_WasInit Lib "libSDL-1.2.so.0" (flags As UInteger) As UInteger
    Declare Sub SDL_Quit Lib "libSDL-1.2.so.0" ()
    Declare Function SDL_GetError Lib "libSDL-1.2.so.0" () As IntPtr
    Declare Function SDL_ListModes Lib "libSDL-1.2.so.0" (format As IntPtr, flags As UInteger) As IntPtr
    Declare Function SDL_SetVideoMode Lib "libSDL-1.2.so.0" (width As Integer, height As Integer, bpp As Integer, flags As UInteger) As IntPtr
    Declare Sub SDL_WM_SetCaption Lib "libSDL-1.2.so.0" (title As String, icon As IntPtr)
    Declare Function SDL_ShowCursor Lib "libSDL-1.2.so.0" (toggle As Integer) As Integer
    Declare Function SDL_Flip Lib "libSDL-1.2.so.0" (screen As IntPtr) As Integer
    Declare Function SDL_CreateRGBSurface Lib "libSDL-1.2.so.0" (flags As UInteger, width As Integer, height As Integer, depth As Integer,
                                                                 rmask As UInteger, gmask As UInteger, bmask As UInteger, amask As UInteger) As IntPtr
    Declare Function SDL_CreateRGBSurfaceFrom Lib "libSDL-1.2.so.0" (pixels As IntPtr, width As Integer, height As Integer, depth As Integer, pitch As Integer,
                                                                     rmask As UInteger, gmask As UInteger, bmask As UInteger, amask As UInteger) As IntPtr
    Declare Function SDL_UpperBlit Lib "libSDL-1.2.so.0" (src As IntPtr, ByRef srcrect As SDL_Rect, dst As IntPtr, ByRef dstrect As SDL_Rect) As Integer
    Declare Function SDL_SetColorKey Lib "libSDL-1.2.so.0" (surface As IntPtr, flag As UInteger, key As UInteger) As Integer
    Declare Sub SDL_FreeSurface Lib "libSDL-1.2.so.0" (surface As IntPtr)
    Declare Function SDL_PollEvent Lib "libSDL-1.2.so.0" (sdlEvent As IntPtr) As Integer
    Declare Function SDL_RWFromMem Lib "libSDL-1.2.so.0" (mem As IntPtr, size As Integer) As IntPtr

    Declare Function TTF_Init Lib "libSDL_ttf-2.0.so.0" () As Integer
    Declare Function TTF_WasInit Lib "libSDL_ttf-2.0.so.0" () As Integer
    Declare Function TTF_OpenFontRW Lib "libSDL_ttf-2.0.so.0" (src As IntPtr, freesrc As Integer, ptsize As Integer) As IntPtr
    Declare Sub TTF_CloseFont Lib "libSDL_ttf-2.0.so.0" (font As IntPtr)
    ' SDL_Color is passed by value: four bytes, red lowest.
    Declare Function TTF_RenderUTF8_Solid Lib "libSDL_ttf-2.0.so.0" (font As IntPtr, text As String, fg As Integer) As IntPtr
    Declare Function TTF_RenderUTF8_Shaded Lib "libSDL_ttf-2.0.so.0" (font As IntPtr, text As String, fg As Integer, bg As Integer) As IntPtr
    Declare Function TTF_RenderUTF8_Blended Lib "libSDL_ttf-2.0.so.0" (font As IntPtr, text As String, fg As Integer) As IntPtr

    Function SdlColor(color As Color) As Integer
        Return color.R Or (CInt(color.G) << 8) Or (CInt(color.B) << 16)
    End Function

    ''' <summary>
    ''' Passes on what an SDL call returned, or throws SDL's own error text where it failed.
    ''' </summary>
    Function Check(result As IntPtr) As IntPtr
        If result = IntPtr.Zero Then
            ' Failures throw a plain Exception carrying SDL's error text in this stub, where
            ' SdlDotNet throws its own SdlException.
            Throw New Exception(Marshal.PtrToStringAnsi(SDL_GetError()))
        End If
        Return result
    End Function

    Sub Check(result As Integer)
        If result < 0 Then
            Check(IntPtr.Zero)
        End If
    End Sub

    Sub InitVideo()
        If SDL_WasInit(SDL_INIT_VIDEO) = 0 Then
            Check(SDL_Init(SDL_INIT_VIDEO))
        End If
    End Sub
End Module
