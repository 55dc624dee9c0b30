' Stand-in for SdlDotNet's graphics: surfaces, the display and TrueType fonts, done by SDL 1.2 and
' SDL_ttf (see Native.vb).
Namespace Graphics
    Public Class Surface
        Implements IDisposable

        Friend Handle As IntPtr
        ' The display surface belongs to SDL, and is never freed here.
        Private ReadOnly owned As Boolean

        Friend Sub New(handle As IntPtr, owned As Boolean)
            Me.Handle = Check(handle)
            Me.owned = owned
        End Sub

        ''' <summary>
        ''' A black 32-bit surface.
        ''' </summary>
        Public Sub New(width As Integer, height As Integer)
            Me.New(SDL_CreateRGBSurface(0, width, height, 32, &HFF0000UI, &HFF00UI, &HFFUI, 0), True)
        End Sub

        Public Sub New(bitmap As Bitmap)
            Me.New(bitmap.Width, bitmap.Height)
            Dim pixels = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            Dim view As IntPtr = Check(SDL_CreateRGBSurfaceFrom(pixels.Scan0, pixels.Width, pixels.Height, 32, pixels.Stride, &HFF0000UI, &HFF00UI, &HFFUI, 0))
            Try
                BlitFrom(view, New SDL_Rect(0, 0), Point.Empty)
            Finally
                SDL_FreeSurface(view)
                bitmap.UnlockBits(pixels)
            End Try
        End Sub

        Private Sub BlitFrom(source As IntPtr, sourceRect As SDL_Rect, destination As Point)
            Check(SDL_UpperBlit(source, sourceRect, Handle, New SDL_Rect(destination.X, destination.Y)))
        End Sub

        Public Sub Blit(source As Surface)
            Blit(source, Point.Empty)
        End Sub

        Public Sub Blit(source As Surface, destination As Point)
            BlitFrom(source.Handle, New SDL_Rect(0, 0), destination)
        End Sub

        Public Sub Blit(source As Surface, destination As Point, sourceRectangle As Rectangle)
            BlitFrom(source.Handle, New SDL_Rect(sourceRectangle.X, sourceRectangle.Y, sourceRectangle.Width, sourceRectangle.Height), destination)
        End Sub

        ''' <summary>
        ''' Blits the source's top-left part, clipped to the destination rectangle.
        ''' </summary>
        Public Sub Blit(source As Surface, destinationRectangle As Rectangle)
            Blit(source, destinationRectangle.Location, New Rectangle(Point.Empty, destinationRectangle.Size))
        End Sub

        ''' <summary>
        ''' Puts that rectangle of the background back.
        ''' </summary>
        Public Sub [Erase](rectangle As Rectangle, background As Surface)
            Blit(background, rectangle.Location, rectangle)
        End Sub

        ''' <summary>
        ''' When True, blits of this surface skip its black.
        ''' </summary>
        Public WriteOnly Property Transparent As Boolean
            Set(value As Boolean)
                Check(SDL_SetColorKey(Handle, If(value, SDL_SRCCOLORKEY, 0UI), 0))
            End Set
        End Property

        ''' <summary>
        ''' Shows the display surface on screen.
        ''' </summary>
        Public Sub Update()
            Check(SDL_Flip(Handle))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If owned AndAlso Handle <> IntPtr.Zero Then
                SDL_FreeSurface(Handle)
                Handle = IntPtr.Zero
            End If
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overrides Sub Finalize()
            Dispose()
        End Sub
    End Class

    Public NotInheritable Class Video
        ''' <summary>
        ''' The full-screen modes that SDL lists, smallest first; none where it lists none or any.
        ''' </summary>
        Public Shared Function ListModes() As Size()
            InitVideo()
            Dim modes As New List(Of Size)
            Dim list As IntPtr = SDL_ListModes(IntPtr.Zero, SDL_FULLSCREEN)
            If list <> IntPtr.Zero AndAlso list <> New IntPtr(-1) Then
                ' SDL's pointers to its modes run largest first, and end in a null one.
                Dim rect As IntPtr = Marshal.ReadIntPtr(list)
                Do Until rect = IntPtr.Zero
                    modes.Insert(0, New Size(Marshal.ReadInt16(rect, 4) And &HFFFF, Marshal.ReadInt16(rect, 6) And &HFFFF))
                    list += IntPtr.Size
                    rect = Marshal.ReadIntPtr(list)
                Loop
            End If
            Return modes.ToArray
        End Function

        Public Shared Function SetVideoMode(width As Integer, height As Integer, resizable As Boolean, openGL As Boolean, fullScreen As Boolean) As Surface
            InitVideo()
            Dim flags As UInteger = If(resizable, SDL_RESIZABLE, 0UI) Or If(openGL, SDL_OPENGL, 0UI) Or If(fullScreen, SDL_FULLSCREEN, 0UI)
            Return New Surface(SDL_SetVideoMode(width, height, 0, flags), False)
        End Function

        Public Shared WriteOnly Property WindowCaption As String
            Set(value As String)
                SDL_WM_SetCaption(value, IntPtr.Zero)
            End Set
        End Property
    End Class

    Public Class Font
        Implements IDisposable

        Private handle As IntPtr
        ' SDL_ttf reads the font from this copy for as long as it is open.
        Private data As IntPtr

        Public Sub New(fontData As Byte(), pointSize As Integer)
            If TTF_WasInit() = 0 Then
                Check(TTF_Init())
            End If
            data = Marshal.AllocHGlobal(fontData.Length)
            Marshal.Copy(fontData, 0, data, fontData.Length)
            handle = Check(TTF_OpenFontRW(Check(SDL_RWFromMem(data, fontData.Length)), 1, pointSize))
        End Sub

        Public Function Render(text As String, color As Color, antialias As Boolean) As Surface
            If antialias Then
                Return New Surface(TTF_RenderUTF8_Blended(handle, text, SdlColor(color)), True)
            End If
            Return New Surface(TTF_RenderUTF8_Solid(handle, text, SdlColor(color)), True)
        End Function

        ''' <summary>
        ''' The text on a solid background.
        ''' </summary>
        Public Function Render(text As String, foreColor As Color, backColor As Color) As Surface
            Return New Surface(TTF_RenderUTF8_Shaded(handle, text, SdlColor(foreColor), SdlColor(backColor)), True)
        End Function

        Public Sub Close()
            If handle <> IntPtr.Zero Then
                TTF_CloseFont(handle)
                Marshal.FreeHGlobal(data)
                handle = IntPtr.Zero
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
