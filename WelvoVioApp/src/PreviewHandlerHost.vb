' Hosts a native shell preview handler inside a WPF layout. The host creates a plain child window.
' Open looks up the handler CLSID registered for the file's extension and creates the COM object.
' It then initializes the handler from a path, a shell item or a read-only stream, hands it the
' child window and a pixel rectangle, and starts the preview. The current handler and any open
' file stream live in fields that Unload releases; Open calls Unload first, and window destruction
' calls it before the child window goes away.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' WPF-Host fuer eine native Windows-Vorschau (IPreviewHandler, COM). Genau
''' wie ein File-Explorer-Vorschaubereich: ein Native-Child-Fenster wird an
''' ein WPF-Host-Element gereicht, IPreviewHandler wird auf dieses Fenster
''' gemountet und rendert den Inhalt; Groessenaenderungen reicht der Host
''' per SetRect weiter.
''' </summary>
Public Class PreviewHandlerHost
    Inherits HwndHost

#Region "win32 / COM interop"

    ''' <summary>
    ''' Reads a string from the shell's file-association data; FindHandler uses it to get the class
    ''' ID registered for an extension and an interface. pcchOut carries the buffer size in
    ''' characters in and the written length out.
    ''' </summary>
    <DllImport("shlwapi.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function AssocQueryString(
        flags As Integer, str As Integer, pszAssoc As String,
        pszExtra As String, pszOut As StringBuilder, ByRef pcchOut As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Creates a COM object by class ID and asks it for riid; the HRESULT result is 0 on success.
    ''' </summary>
    <DllImport("ole32.dll")>
    Private Shared Function CoCreateInstance(
        <[In]> ByRef rclsid As Guid, pUnkOuter As IntPtr, dwClsContext As UInteger,
        <[In]> ByRef riid As Guid,
        <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object) As Integer
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHCreateItemFromParsingName(
        pszPath As String, pbc As IntPtr, <[In]> ByRef riid As Guid,
        <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object) As Integer
    End Function

    ''' <summary>
    ''' Used only in BuildWindowCore to make the child window the preview handler draws into.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function CreateWindowEx(
        exStyle As Integer, className As String, windowName As String,
        style As Integer, x As Integer, y As Integer, width As Integer,
        height As Integer, parent As IntPtr, menu As IntPtr,
        instance As IntPtr, param As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyWindow(hwnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function RedrawWindow(hwnd As IntPtr, rect As IntPtr, rgn As IntPtr, flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Field order matches the Win32 RECT layout, because the handler reads the fields by position.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer, Top As Integer, Right As Integer, Bottom As Integer
    End Structure

    ''' <summary>
    ''' Each ComImport interface lists its methods in native vtable order, since calls go by slot;
    ''' reordering or dropping a method would call the wrong function. TypeOf checks against these
    ''' interfaces run a QueryInterface on the COM object.
    ''' </summary>
    <ComImport, Guid("b7d14566-0509-4cce-a71f-0a554233bd9b"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IInitializeWithFile
        Sub Initialize(
            <MarshalAs(UnmanagedType.LPWStr)> pszFilePath As String, grfMode As UInteger)
    End Interface

    <ComImport, Guid("7f73be3f-fb79-493c-a6c7-7ee14e245841"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IInitializeWithItem
        Sub Initialize(
            <MarshalAs(UnmanagedType.Interface)> psi As Object, grfMode As UInteger)
    End Interface

    <ComImport, Guid("b824b49d-22ac-4161-ac8a-9916e8fa3f7f"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IInitializeWithStream
        Sub Initialize(pstream As Runtime.InteropServices.ComTypes.IStream, grfMode As UInteger)
    End Interface

    <ComImport, Guid("fc4801a3-2ba9-11cf-a229-00aa003d7352"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IObjectWithSite
        Sub SetSite(<MarshalAs(UnmanagedType.IUnknown)> pUnkSite As Object)
        ''' <summary>
        ''' PreserveSig hands back the HRESULT instead of turning failures into exceptions.
        ''' </summary>
        <PreserveSig>
        Function [GetSite](ByRef riid As Guid, ByRef ppvSite As IntPtr) As Integer
    End Interface

    <ComImport, Guid("fec87aaf-35f9-447a-adb7-20234491401a"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IPreviewHandlerFrame
        <PreserveSig> Function [GetWindowContext](pinfo As IntPtr) As Integer
        <PreserveSig> Function [TranslateAccelerator](pmsg As IntPtr) As Integer
    End Interface

    <ComImport, Guid("8895b1c6-b41f-4c1c-a562-0d564250836f"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IPreviewHandler
        Sub SetWindow(hwnd As IntPtr, ByRef rect As RECT)
        Sub SetRect(ByRef rect As RECT)
        Sub DoPreview()
        Sub Unload()
        Sub SetFocus()
        Sub QueryFocus(ByRef phwnd As IntPtr)
        <PreserveSig> Function [TranslateAccelerator](pmsg As IntPtr) As Integer
    End Interface

    ''' <summary>
    ''' Passed to the handler as its site in Open. It supplies no window context and handles no
    ''' keys, so keystrokes are never taken over by the host.
    ''' </summary>
    <ComVisible(True), ClassInterface(ClassInterfaceType.None)>
    Public Class PreviewFrame
        Implements IPreviewHandlerFrame
        Public Function [GetWindowContext](pinfo As IntPtr) As Integer Implements IPreviewHandlerFrame.GetWindowContext
            ' A failure HRESULT, so the handler receives no frame information.
            Return &H80004001
        End Function
        Public Function [TranslateAccelerator](pmsg As IntPtr) As Integer Implements IPreviewHandlerFrame.TranslateAccelerator
            Return 1 ' S_FALSE: nicht verarbeitet
        End Function
    End Class

    Partial Private Class ComStream
        Implements Runtime.InteropServices.ComTypes.IStream
        ''' <summary>
        ''' The wrapper does not own this stream: the host keeps it in _stream and Unload disposes
        ''' it.
        ''' </summary>
        Private ReadOnly _s As IO.Stream
        Public Sub New(s As IO.Stream)
            _s = s
        End Sub
        ''' <summary>
        ''' Only the type and size are filled in; grfStatFlag is ignored, so no name is returned.
        ''' </summary>
        Public Sub [Stat](ByRef pstatstg As Runtime.InteropServices.ComTypes.STATSTG, grfStatFlag As Integer) Implements Runtime.InteropServices.ComTypes.IStream.Stat
            pstatstg = New Runtime.InteropServices.ComTypes.STATSTG With {
                .type = 2, ' STGTY_STREAM
                .cbSize = _s.Length, .grfMode = 0}
        End Sub
        ''' <summary>
        ''' Read and Seek work on the wrapped stream. The byte count and the new position are
        ''' written only where the caller passed a pointer for them.
        ''' </summary>
        Public Sub [Read](pv As Byte(), cb As Integer, pcbRead As IntPtr) Implements Runtime.InteropServices.ComTypes.IStream.Read
            ' Stream.Read may return fewer than cb bytes and returns 0 at the end; that count is
            ' what the handler sees.
            Dim count = _s.Read(pv, 0, cb)
            If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, count)
        End Sub
        Public Sub [Seek](dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements Runtime.InteropServices.ComTypes.IStream.Seek
            ' STREAM_SEEK_SET, _CUR and _END have the values of SeekOrigin.Begin, Current and End.
            Dim position = _s.Seek(dlibMove, CType(dwOrigin, IO.SeekOrigin))
            If plibNewPosition <> IntPtr.Zero Then Marshal.WriteInt64(plibNewPosition, position)
        End Sub
        ''' <summary>
        ''' The handler gets a read-only stream: write and resize requests throw, and COM interop
        ''' turns the exception into a failure HRESULT.
        ''' </summary>
        Public Sub [Write](pv As Byte(), cb As Integer, pcbWritten As IntPtr) Implements Runtime.InteropServices.ComTypes.IStream.Write
            Throw New UnauthorizedAccessException()
        End Sub
        Public Sub [SetSize](libNewSize As Long) Implements Runtime.InteropServices.ComTypes.IStream.SetSize
            Throw New UnauthorizedAccessException()
        End Sub
        Public Sub [CopyTo](pstm As Runtime.InteropServices.ComTypes.IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements Runtime.InteropServices.ComTypes.IStream.CopyTo
            Throw New NotSupportedException()
        End Sub
        ''' <summary>
        ''' Commit, Revert and the region locks do nothing and report success, since nothing is ever
        ''' written.
        ''' </summary>
        Public Sub [Commit](grfCommitFlags As Integer) Implements Runtime.InteropServices.ComTypes.IStream.Commit
        End Sub
        Public Sub [Revert]() Implements Runtime.InteropServices.ComTypes.IStream.Revert
        End Sub
        Public Sub [LockRegion](libOffset As Long, cb As Long, dwLockType As Integer) Implements Runtime.InteropServices.ComTypes.IStream.LockRegion
        End Sub
        Public Sub [UnlockRegion](libOffset As Long, cb As Long, dwLockType As Integer) Implements Runtime.InteropServices.ComTypes.IStream.UnlockRegion
        End Sub
        Public Sub [Clone](ByRef ppstm As Runtime.InteropServices.ComTypes.IStream) Implements Runtime.InteropServices.ComTypes.IStream.Clone
            Throw New NotSupportedException()
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' IID of IPreviewHandler, passed as the extra string to AssocQueryString so the lookup returns
    ''' the preview handler registered for the extension.
    ''' </summary>
    Private Const IPreviewHandlerGuid As String = "{8895b1c6-b41f-4c1c-a562-0d564250836f}"
    ''' <summary>
    ''' _hwnd is the child window from BuildWindowCore that SetWindow receives; _handler is Nothing
    ''' whenever no preview is loaded; _stream is set only on the stream initialization path.
    ''' </summary>
    Private _hwnd As IntPtr
    Private _handler As IPreviewHandler
    Private _stream As IO.Stream

    ''' <summary>
    ''' ASSOCF_INIT_DEFAULTTOSTAR makes the lookup fall back to the "*" association when the
    ''' extension has no value of its own.
    ''' </summary>
    Private Const ASSOCF_INIT_DEFAULTTOSTAR As Integer = &H4
    Private Const ASSOCSTR_SHELLEXTENSION As Integer = 16
    Private Const CLSCTX_INPROC_SERVER As UInteger = 1
    Private Const CLSCTX_LOCAL_SERVER As UInteger = 4
    ''' <summary>
    ''' STGM_READ is zero, so every Initialize call requests plain read access.
    ''' </summary>
    Private Const STGM_READ As UInteger = 0
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const RDW_INVALIDATE As UInteger = 1
    Private Const RDW_ERASE As UInteger = 4
    Private Const RDW_ALLCHILDREN As UInteger = 128
    Private Const RDW_UPDATENOW As UInteger = 256

    ''' <summary>
    ''' Returns the CLSID for an extension given with its dot, such as ".pdf". It returns Nothing
    ''' for an empty extension (a file without one), a failed lookup or a result that does not parse
    ''' as a GUID.
    ''' </summary>
    Public Shared Function FindHandler(ByVal extension As String) As Guid?
        If String.IsNullOrEmpty(extension) Then Return Nothing
        Dim length As UInteger = 256
        Dim sb As New StringBuilder(CInt(length))
        If AssocQueryString(ASSOCF_INIT_DEFAULTTOSTAR, ASSOCSTR_SHELLEXTENSION,
                            extension, IPreviewHandlerGuid, sb, length) <> 0 Then
            Return Nothing
        End If
        Dim handlerId As Guid
        If Guid.TryParse(sb.ToString(), handlerId) Then Return handlerId
        Return Nothing
    End Function

    ''' <summary>
    ''' Oeffnet <paramref name="path"/> als native Vorschau. Bei false ist
    ''' <paramref name="errorText"/> gesetzt.
    ''' </summary>
    Public Function Open(ByVal path As String, ByRef errorText As String) As Boolean
        ' Releases any previous handler and stream first, so the old preview is gone even when
        ' this call fails.
        Unload()
        Dim clsid = FindHandler(IO.Path.GetExtension(path))
        If Not clsid.HasValue Then
            errorText = "Für diesen Dateityp ist keine Windows-Vorschau installiert."
            Return False
        End If
        Dim handler As Object = Nothing
        Try
            handler = CreateHandler(clsid.Value)

            ' Handler EINMAL fuer alle Initialisierungspfade typisieren; die
            ' COM-Interfaces sind als [ComImport] wie IPreviewHandler
            ' aufgebaut (QueryInterface zur Laufzeit).
            If TypeOf handler Is IObjectWithSite Then
                ' A handler that rejects the site is still previewed, so SetSite errors are
                ' ignored.
                Try
                    DirectCast(handler, IObjectWithSite).SetSite(New PreviewFrame())
                Catch
                End Try
            End If
            ' Initialization is tried in the order file path, shell item, stream. Only the first
            ' interface the handler supports is used.
            If TypeOf handler Is IInitializeWithFile Then
                DirectCast(handler, IInitializeWithFile).Initialize(path, STGM_READ)
            ElseIf TypeOf handler Is IInitializeWithItem Then
                Dim item As Object = Nothing
                Dim iid = IID_IShellItem
                Marshal.ThrowExceptionForHR(SHCreateItemFromParsingName(path, IntPtr.Zero, iid, item))
                DirectCast(handler, IInitializeWithItem).Initialize(item, STGM_READ)
            ElseIf TypeOf handler Is IInitializeWithStream Then
                ' Kept in _stream so it stays open while the handler reads it. Sharing Write and
                ' Delete lets other programs change or delete the file meanwhile.
                _stream = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read,
                    IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete)
                DirectCast(handler, IInitializeWithStream).Initialize(New ComStream(_stream), STGM_READ)
            Else
                errorText = "Der Vorschau-Handler unterstützt keine bekannte Initialisierung."
                ' Released here because the object was never stored in _handler, so Unload would
                ' not reach it.
                Marshal.ReleaseComObject(handler)
                Return False
            End If

            ' From here _handler owns the object, so if a later step throws, the release is left
            ' to Unload in the Catch.
            _handler = DirectCast(handler, IPreviewHandler)
            Dim r = ClientRect()
            ' SetWindow must come before DoPreview so the handler knows its parent window and
            ' area.
            _handler.SetWindow(_hwnd, r)
            _handler.SetRect(r)
            _handler.DoPreview()
            ' The callback runs at Background priority, after pending layout, and applies the size
            ' known by then. Comparing with mounted makes it do nothing once a later Open or
            ' Unload has replaced or cleared _handler.
            Dim mounted = _handler
            Dispatcher.BeginInvoke(DispatcherPriority.Background,
                                   New Action(Sub()
                                                      If Not ReferenceEquals(_handler, mounted) Then Return
                                                      Try
                                                          Dim cr = ClientRect()
                                                          _handler.SetRect(cr)
                                                          ' Invalidate, erase and repaint the host and the
                                                          ' handler's child windows at once.
                                                          RedrawWindow(_hwnd, IntPtr.Zero, IntPtr.Zero,
                                                              RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN Or RDW_UPDATENOW)
                                                      Catch
                                                      End Try
                                                  End Sub))
            Return True
        Catch ex As Exception
            errorText = "Windows-Vorschau fehlgeschlagen: " & ex.Message
            ' Releases whatever was created before the failure, including an already opened
            ' stream and a handler whose initialization failed before it was stored.
            If handler IsNot Nothing AndAlso _handler Is Nothing Then Marshal.FinalReleaseComObject(handler)
            Unload()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries an out-of-process server first. If that call fails or yields no object, the in-process
    ''' server is created, and a failure there is thrown as an exception.
    ''' </summary>
    Private Shared Function CreateHandler(ByVal clsid As Guid) As Object
        Dim iid = GetType(IPreviewHandler).GUID
        Dim handler As Object = Nothing
        If CoCreateInstance(clsid, IntPtr.Zero, CLSCTX_LOCAL_SERVER, iid, handler) = 0 AndAlso Not handler Is Nothing Then
            Return handler
        Else
            Marshal.ThrowExceptionForHR(CoCreateInstance(clsid, IntPtr.Zero, CLSCTX_INPROC_SERVER, iid, handler))
            Return handler
        End If
    End Function

    ''' <summary>
    ''' Does nothing when nothing is loaded. Errors from the handler's Unload and from its release
    ''' are swallowed, so they cannot keep the stream from being disposed or the fields from being
    ''' cleared.
    ''' </summary>
    Public Sub Unload()
        If Not _handler Is Nothing Then
            Try : _handler.Unload() : Catch : End Try
            Try : Marshal.FinalReleaseComObject(_handler) : Catch : End Try
            _handler = Nothing
        End If
        If Not _stream Is Nothing Then _stream.Dispose()
        _stream = Nothing
    End Sub

    ''' <summary>
    ''' Converts the element size from device-independent units to pixels: an ActualWidth of 400 at
    ''' a DpiScaleX of 1.5 gives Right = 600. Left and Top stay 0 because the rectangle is relative
    ''' to the host's own child window.
    ''' </summary>
    Private Function ClientRect() As RECT
        Dim dpi = VisualTreeHelper.GetDpi(Me)
        Return New RECT With {
            .Right = CInt(ActualWidth * dpi.DpiScaleX),
            .Bottom = CInt(ActualHeight * dpi.DpiScaleY)}
    End Function

    ''' <summary>
    ''' The "static" window class is built in, so it needs no registration; the 100 by 100 size is
    ''' only a starting value until WPF layout sizes the window. WS_CLIPCHILDREN keeps it from
    ''' painting over the handler's child windows. Open relies on this having run, because SetWindow
    ''' passes _hwnd.
    ''' </summary>
    Protected Overrides Function BuildWindowCore(ByVal hwndParent As HandleRef) As HandleRef
        _hwnd = CreateWindowEx(0, "static", "", WS_CHILD Or WS_VISIBLE Or WS_CLIPCHILDREN,
            0, 0, 100, 100, hwndParent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        Return New HandleRef(Me, _hwnd)
    End Function

    ''' <summary>
    ''' The handler is unloaded and released while its parent window still exists; only then is the
    ''' window destroyed.
    ''' </summary>
    Protected Overrides Sub DestroyWindowCore(ByVal hwnd As HandleRef)
        Unload()
        DestroyWindow(hwnd.Handle)
    End Sub

    ''' <summary>
    ''' Passes each new layout size to the loaded handler as a pixel rectangle; handler errors are
    ''' ignored so layout carries on.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ' Trackt die Host-Groesse live.
        If Not _handler Is Nothing Then
            Try
                Dim r = ClientRect()
                _handler.SetRect(r)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Requested from SHCreateItemFromParsingName in Open, so IInitializeWithItem receives an
    ''' IShellItem.
    ''' </summary>
    Private Shared ReadOnly IID_IShellItem As New Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe")

End Class
