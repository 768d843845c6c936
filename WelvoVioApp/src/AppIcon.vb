Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Small helper to feed <see cref="Image"/> controls with the real
''' application icon instead of a vector drawing. The icon lives in the
''' WPF pack resource <c>Assets/welvovio.ico</c> and is decoded as an
''' ICO bitmap decoder - from that we pick the frame whose pixel width
''' is closest to the size in device independent pixels on screen.
''' </summary>
Public NotInheritable Class AppIcon
    Private Shared _frames As List(Of BitmapFrame)

    Private Sub New()
    End Sub

    Private Shared Function Frames() As List(Of BitmapFrame)
        If _frames Is Nothing Then
            Dim res = System.Windows.Application.GetResourceStream(New Uri("pack://application:,,,/Assets/welvovio.ico"))
            Using res.Stream
                Dim decoder = New IconBitmapDecoder(res.Stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
                ' Frames are sorted ascending by width so the first match in GetFrame is the
                ' smallest frame wide enough; the list is decoded once and cached.
                _frames = decoder.Frames.OrderBy(Function(f) f.PixelWidth).ToList()
            End Using
        End If
        Return _frames
    End Function

    ''' <summary>
    ''' Picks the frame with physical pixels closest above the requested
    ''' device independent pixel size.
    ''' </summary>
    Public Shared Function GetFrame(devicePixels As Double) As BitmapSource
        ' The 0.5 tolerance absorbs rounding, e.g. a request of 48.4 still picks a 48 px frame.
        ' With no frame wide enough, the largest one is used.
        Dim framePick = Frames().FirstOrDefault(Function(f) f.PixelWidth >= devicePixels - 0.5)
        Return If(framePick, Frames().Last())
    End Function

    ''' <summary>
    ''' Wires up an <see cref="Image"/> control so it always renders the
    ''' best matching frame for the current monitor DPI.
    ''' </summary>
    Public Shared Sub Attach(image As Image)
        ' High quality scaling because the chosen frame rarely matches the on-screen size exactly.
        RenderOptions.SetBitmapScalingMode(image, BitmapScalingMode.HighQuality)
        Dim update As Action =
            Sub()
                Dim dpi = VisualTreeHelper.GetDpi(image)
                ' An unset width counts as 32 DIP, e.g. 32 at 150% scaling asks for 48 device
                ' pixels.
                Dim width = If(Double.IsNaN(image.Width), 32.0, image.Width)
                image.Source = GetFrame(width * dpi.DpiScaleX)
            End Sub
        ' Runs now and again on Loaded and DpiChanged; later width changes do not pick a new
        ' frame.
        update()
        AddHandler image.Loaded, Sub() update()
        AddHandler image.DpiChanged, Sub() update()
    End Sub
End Class
