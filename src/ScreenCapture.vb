' Captures the primary screen as JPEG bytes, reusing one shared set of bitmaps, graphics, stream
' and encoder settings that is rebuilt only when the screen size changes. Each capture copies the
' screen and can black out one window's rectangle. It then scales down to a 320x180 preview and
' compares its pixels with the previous preview; an unchanged frame yields Nothing unless capture
' is forced. All shared state is touched under one lock. ReleaseResources frees everything, and
' the next capture recreates it.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
''' <summary>
''' Pairs a buffer with the count of valid leading bytes; the buffer can be longer than the data, so
''' readers must respect Length.
''' </summary>
Public NotInheritable Class CapturedScreenFrame

    Public Sub New(buffer As Byte(), length As Integer)
        If buffer Is Nothing Then
            Throw New ArgumentNullException(NameOf(buffer))
        End If

        ' Length must lie between 1 and the buffer size, so an empty frame cannot be represented.
        If length < 1 OrElse length > buffer.Length Then
            Throw New ArgumentOutOfRangeException(NameOf(length))
        End If

        Me.Buffer = buffer
        Me.Length = length
    End Sub

    Public ReadOnly Property Buffer As Byte()

    Public ReadOnly Property Length As Integer

End Class

Public Class ScreenCapture

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Private Const PreviewWidth As Integer = 320
    Private Const PreviewHeight As Integer = 180
    ''' <summary>
    ''' Looked up once when the type initializes; First throws if no JPEG encoder is registered.
    ''' </summary>
    Private Shared ReadOnly JpegEncoder As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(
        Function(codec As ImageCodecInfo) codec.FormatID = ImageFormat.Jpeg.Guid)
    Private Shared ReadOnly CaptureLock As New Object()
    Private Shared CaptureBitmap As Bitmap = Nothing
    Private Shared CaptureGraphics As Graphics = Nothing
    Private Shared CaptureStream As MemoryStream = Nothing
    Private Shared JpegParameters As EncoderParameters = Nothing
    Private Shared PreviewBitmap As Bitmap = Nothing
    Private Shared PreviewGraphics As Graphics = Nothing
    Private Shared LastPreviewPixels As Byte() = Nothing
    Private Shared CurrentPreviewPixels As Byte() = Nothing
    ''' <summary>
    ''' The returned frame's Buffer is the shared stream's internal array, so it stays valid only
    ''' until the next capture overwrites or replaces it; callers that keep the bytes must copy
    ''' them, as CaptureScreen does.
    ''' </summary>
    Public Shared Function CaptureScreenFrame(Optional forceCapture As Boolean = False, Optional excludedWindowHandle As IntPtr = Nothing) As CapturedScreenFrame
        SyncLock CaptureLock

            Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds

            If bounds.Width < 1 OrElse bounds.Height < 1 Then
                Throw New InvalidOperationException("Primary display dimensions are invalid.")
            End If

            ' All resources are recreated together whenever the size differs, so the preview
            ' buffers and the stream always match the current bitmap.
            If CaptureBitmap Is Nothing OrElse CaptureBitmap.Width <> bounds.Width OrElse CaptureBitmap.Height <> bounds.Height Then
                ReleaseResourcesInternal()

                CaptureBitmap = New Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppArgb)
                CaptureGraphics = Graphics.FromImage(CaptureBitmap)
                PreviewBitmap = New Bitmap(PreviewWidth, PreviewHeight, PixelFormat.Format32bppArgb)
                PreviewGraphics = Graphics.FromImage(PreviewBitmap)
                ' Starts the stream at one-eighth of the pixel count, with a minimum of 1024
                ' bytes; e.g. 1920x1080 gives 259200. Long arithmetic keeps large screens from
                ' overflowing Integer.
                Dim initialCapacity As Integer = CInt(Math.Max(1024L, CLng(bounds.Width) * CLng(bounds.Height) \ 8L))
                CaptureStream = New MemoryStream(initialCapacity)
                JpegParameters = New EncoderParameters(1)
                JpegParameters.Param(0) = New EncoderParameter(Encoder.Quality, 50L)
            End If

            CaptureGraphics.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)

            If excludedWindowHandle <> IntPtr.Zero Then
                Dim windowRectangle As New RECT
                If GetWindowRect(excludedWindowHandle, windowRectangle) Then
                    ' Window coordinates are clipped to the screen, then shifted into bitmap
                    ' coordinates by subtracting the screen origin.
                    Dim excludedBounds As Rectangle = Rectangle.Intersect(bounds, Rectangle.FromLTRB(windowRectangle.Left, windowRectangle.Top, windowRectangle.Right, windowRectangle.Bottom))
                    If excludedBounds.Width > 0 AndAlso excludedBounds.Height > 0 Then
                        Using blackBrush As New SolidBrush(Color.Black)
                            CaptureGraphics.FillRectangle(blackBrush, excludedBounds.X - bounds.X, excludedBounds.Y - bounds.Y, excludedBounds.Width, excludedBounds.Height)
                        End Using
                    End If
                End If
            End If

            ' Change detection runs after the blackout, so activity only inside the excluded
            ' window does not count. It also runs on forced captures, which keeps the stored
            ' baseline current.
            Dim desktopChanged As Boolean = HasDesktopChanged()
            If Not forceCapture AndAlso Not desktopChanged Then
                Return Nothing
            End If

            ' Resetting length and position lets the same stream hold each new JPEG, reusing its
            ' capacity when the image fits.
            CaptureStream.SetLength(0)
            CaptureStream.Position = 0

            CaptureBitmap.Save(CaptureStream, JpegEncoder, JpegParameters)

            ' GetBuffer returns the whole backing array, which can be longer than the JPEG, so the
            ' exact length is passed alongside it.
            Return New CapturedScreenFrame(CaptureStream.GetBuffer(), CInt(CaptureStream.Length))
        End SyncLock
    End Function

    Private Shared Function HasDesktopChanged() As Boolean
        PreviewGraphics.Clear(Color.Black)
        PreviewGraphics.InterpolationMode = InterpolationMode.Low
        PreviewGraphics.PixelOffsetMode = PixelOffsetMode.HighSpeed
        PreviewGraphics.DrawImage(CaptureBitmap, New Rectangle(0, 0, PreviewWidth, PreviewHeight))

        Dim bounds As New Rectangle(0, 0, PreviewWidth, PreviewHeight)
        Dim data As BitmapData = PreviewBitmap.LockBits(bounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            ' Stride can be negative for bottom-up bitmaps, so its absolute value times the row
            ' count gives the size: 320 pixels at 4 bytes is 1280 per row, or 230400 bytes in
            ' total.
            Dim byteCount As Integer = Math.Abs(data.Stride) * PreviewHeight
            ' Right after allocation or a release there is no baseline, so the preview is stored
            ' and the frame is reported as changed.
            If LastPreviewPixels Is Nothing OrElse LastPreviewPixels.Length <> byteCount Then
                ReDim LastPreviewPixels(byteCount - 1)
                ReDim CurrentPreviewPixels(byteCount - 1)
                Marshal.Copy(data.Scan0, LastPreviewPixels, 0, byteCount)
                Return True
            End If
            If CurrentPreviewPixels Is Nothing OrElse CurrentPreviewPixels.Length <> byteCount Then
                ReDim CurrentPreviewPixels(byteCount - 1)
            End If
            Marshal.Copy(data.Scan0, CurrentPreviewPixels, 0, byteCount)
            ' A single differing byte counts as a change, and the current preview then becomes the
            ' new baseline; when nothing differs, the baseline is left as it was.
            For i As Integer = 0 To byteCount - 1
                If CurrentPreviewPixels(i) <> LastPreviewPixels(i) Then
                    Buffer.BlockCopy(CurrentPreviewPixels, 0, LastPreviewPixels, 0, byteCount)
                    Return True
                End If
            Next
            Return False
        Finally
            ' Unlocking in Finally releases the bits on every return path, including the early
            ' ones.
            PreviewBitmap.UnlockBits(data)
        End Try
    End Function

    ''' <summary>
    ''' Always captures and copies into an exact-size array, so the result does not depend on the
    ''' shared buffer. The copy is made under the capture lock, so no other capture overwrites it.
    ''' </summary>
    Public Shared Function CaptureScreen() As Byte()
        ' SyncLock is re-entrant on the same thread, so the nested lock in CaptureScreenFrame does
        ' not deadlock here.
        SyncLock CaptureLock
            ' A forced capture never returns Nothing, so frame is set whenever no exception is
            ' thrown.
            Dim frame As CapturedScreenFrame = CaptureScreenFrame(True)
            Dim imageBytes As Byte() = New Byte(frame.Length - 1) {}
            Buffer.BlockCopy(frame.Buffer, 0, imageBytes, 0, frame.Length)
            Return imageBytes
        End SyncLock
    End Function

    Public Shared Sub ReleaseResources()
        SyncLock CaptureLock
            ReleaseResourcesInternal()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The caller must hold CaptureLock; CaptureScreenFrame also calls this when the screen size
    ''' changes. Clearing the preview arrays makes the next comparison report a change.
    ''' </summary>
    Private Shared Sub ReleaseResourcesInternal()
        If PreviewGraphics IsNot Nothing Then
            PreviewGraphics.Dispose()
            PreviewGraphics = Nothing
        End If
        If PreviewBitmap IsNot Nothing Then
            PreviewBitmap.Dispose()
            PreviewBitmap = Nothing
        End If
        If CaptureGraphics IsNot Nothing Then
            CaptureGraphics.Dispose()
            CaptureGraphics = Nothing
        End If
        If CaptureBitmap IsNot Nothing Then
            CaptureBitmap.Dispose()
            CaptureBitmap = Nothing
        End If
        If CaptureStream IsNot Nothing Then
            CaptureStream.Dispose()
            CaptureStream = Nothing
        End If
        If JpegParameters IsNot Nothing Then
            JpegParameters.Dispose()
            JpegParameters = Nothing
        End If
        LastPreviewPixels = Nothing
        CurrentPreviewPixels = Nothing
    End Sub

End Class
