' Extracts a file's text through the Windows IFilter registered for its type, collecting it in a
' TextCollector capped at the context's MaxChars. ExtractAsync starts a dedicated background MTA
' thread that runs ExtractSync, then races that work against a delay of Timeout, which also ends
' when the context's token is cancelled. ExtractSync loads and initialises the filter, then walks
' its chunks. It pulls each text chunk through one reused unmanaged buffer until the chunks run
' out, an error code appears or the collector is full.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

''' <summary>
''' Extrahiert Text ueber Windows-IFilter-COM-Interfaces.
''' COM-Aufrufe koennen haengen bleiben; sie laufen deshalb in einem
''' eigenen Hintergrund-Thread mit konfigurierbarem Timeout.
''' </summary>
Public Class IFilterExtractor
    Implements ITextExtractor

    Private ReadOnly _exts As String()

    Private Const BufferChars As Integer = 8192

    ''' <summary>Maximale Wartezeit auf eine einzelne Extraktion.</summary>
    Public Property Timeout As TimeSpan = TimeSpan.FromMinutes(2)

    Public Sub New(extensions As IEnumerable(Of String))
        ' Extensions are stored lower-cased with the invariant culture.
        _exts = extensions.Select(Function(e As String) e.ToLowerInvariant()).ToArray()
    End Sub

    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) _
        Implements ITextExtractor.Extensions
        Get
            Return _exts
        End Get
    End Property

    Public Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync

        ' RunContinuationsAsynchronously keeps continuations from running inline on the IFilter
        ' thread when it completes tcs.
        Dim tcs As New TaskCompletionSource(Of ExtractionResult)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim thread As New Threading.Thread(
            Sub()
                Try
                    tcs.TrySetResult(ExtractSync(path, ctx))
                Catch ex As Exception

                    tcs.TrySetException(ex)
                End Try
            End Sub) With {
            .IsBackground = True,
            .Name = "IFilter"
        }
        ' SetApartmentState must run before Start, or it throws.
        thread.SetApartmentState(Threading.ApartmentState.MTA)
        thread.Start()

        ' Timeout ohne Blockieren: bei Ueberschreitung wird die Extraktion verworfen.
        Dim deadline = Task.Delay(Timeout, ctx.CancellationToken)
        ' If the delay wins, the extraction thread is not stopped; its later result only lands in
        ' tcs and is never returned.
        Return Task.WhenAny(tcs.Task, deadline).ContinueWith(
            Function(t As Task(Of Task))
                If t.Result Is tcs.Task Then
                    ' GetResult rethrows the original exception from ExtractSync rather than
                    ' wrapping it in an AggregateException.
                    Return tcs.Task.GetAwaiter().GetResult()
                End If
                ' A cancelled token surfaces as OperationCanceledException; otherwise the delay
                ' ran out, and the message shows Timeout in whole seconds, e.g. 2 minutes gives
                ' "120 s".
                ctx.CancellationToken.ThrowIfCancellationRequested()
                Throw New TimeoutException($"IFilter hat nach {Timeout.TotalSeconds:0} s nicht geantwortet.")
            End Function,
            TaskScheduler.Default)
    End Function

    ' Die eigentliche, blockierende Extraktion (im Hintergrund-Thread ausgefuehrt).
    Private Shared Function ExtractSync(path As String, ctx As ExtractionContext) As ExtractionResult
        Dim iUnk As IntPtr
        ' A nonzero HRESULT or a null pointer both become NoTextAvailableException, with the code
        ' shown as eight hex digits.
        Dim rc = NativeMethods.LoadIFilter(path, IntPtr.Zero, iUnk)
        If rc <> 0 OrElse iUnk = IntPtr.Zero Then
            Throw New NoTextAvailableException(
                $"Kein Windows-IFilter fuer diesen Dateityp installiert (0x{rc:X8})")
        End If

        Dim filter = DirectCast(Marshal.GetObjectForIUnknown(iUnk), IFilter)
        ' The runtime wrapper holds its own reference, so the raw pointer from LoadIFilter is
        ' released at once and the wrapper is freed in Finally.
        Marshal.Release(iUnk)

        Dim col As New TextCollector(ctx.MaxChars)
        ' BufferChars UTF-16 characters at 2 bytes each, i.e. 16384 bytes, reused for every
        ' GetText call.
        Dim pBuf = Marshal.AllocHGlobal(BufferChars * 2)

        Try
            ' No attributes are passed (count 0, null array), so the filter returns its default
            ' content.
            Dim init = IFILTER_INIT.CANON_PARAGRAPHS Or IFILTER_INIT.HARD_LINE_BREAKS _
                   Or IFILTER_INIT.CANON_HYPHENS Or IFILTER_INIT.CANON_SPACES _
                   Or IFILTER_INIT.APPLY_INDEX_ATTRIBUTES Or IFILTER_INIT.INDEXING_ONLY
            Dim flags As Integer
            rc = filter.Init(init, 0, IntPtr.Zero, flags)
            If rc <> 0 Then
                Throw New InvalidOperationException($"IFilter.Init fehlgeschlagen (0x{rc:X8}).")
            End If

            Do
                ' Cancellation is checked only between chunks, so a hanging GetText call is not
                ' interrupted here.
                ctx.CancellationToken.ThrowIfCancellationRequested()

                Dim stat = New STAT_CHUNK()
                rc = filter.GetChunk(stat)
                ' End of chunks stops normally. Unavailable embeddings or links skip to the next
                ' chunk. Any other negative HRESULT ends the loop and keeps the text collected so
                ' far.
                If rc = FILTER_E_END_OF_CHUNKS Then
                    Exit Do
                End If
                If rc = FILTER_E_EMBEDDING_UNAVAILABLE OrElse
                   rc = FILTER_E_LINK_UNAVAILABLE Then
                    Continue Do
                End If
                If rc < 0 Then
                    Exit Do
                End If

                If (stat.flags And CHUNK_TEXT) = 0 Then
                    ' Chunk ohne Text: ueberspringen
                    Continue Do
                End If

                ' Absatz-/Zeilenumbruch zwischen Abschnitten, um Woerter trennen
                If stat.breakType <> 0 Then
                    col.Append(vbLf)
                End If

                Do
                    ' cch is reset before each call because GetText overwrites it with the number
                    ' of characters actually written.
                    Dim cch = CUInt(BufferChars)
                    rc = filter.GetText(cch, pBuf)
                    ' When this chunk has no more text, the outer loop asks for the next chunk.
                    If rc = FILTER_E_NO_MORE_TEXT OrElse rc = FILTER_E_NO_TEXT OrElse rc < 0 Then
                        Exit Do
                    End If
                    If cch > 0 Then
                        ' False means MaxChars was reached; returning here still runs Finally, and
                        ' ToResult marks the result Truncated.
                        If Not col.Append(Marshal.PtrToStringUni(pBuf, CInt(cch))) Then
                            Return col.ToResult()
                        End If
                    End If
                Loop While rc <> FILTER_S_LAST_TEXT
            Loop
        Finally
            ' Runs on every exit path, including a failed Init and cancellation, so the buffer and
            ' the COM object are always released.
            Marshal.FreeHGlobal(pBuf)
            Marshal.ReleaseComObject(filter)
        End Try

        Return col.ToResult()
    End Function

#Region "COM-Interop"

    Private NotInheritable Class NativeMethods
        ''' <summary>
        ''' The HRESULT comes back as an Integer rather than an exception, so ExtractSync can report
        ''' it.
        ''' </summary>
        <DllImport("query.dll", EntryPoint:="LoadIFilter", CharSet:=CharSet.Unicode)>
        Public Shared Function LoadIFilter(pwcsPath As String, pUnkOuter As IntPtr, ByRef ppIUnk As IntPtr) As Integer
        End Function
    End Class

    ''' <summary>
    ''' InterfaceIsIUnknown binds methods by vtable slot, so their order must match the native
    ''' interface. PreserveSig returns raw HRESULTs, so success codes such as FILTER_S_LAST_TEXT
    ''' stay visible.
    ''' </summary>
    <ComImport,
     Guid("89BCB740-6119-101A-BCB7-00DD010655AF"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IFilter

        <PreserveSig>
        Function Init(grfFlags As IFILTER_INIT, cAttributes As Integer,
                      aAttributes As IntPtr, ByRef pdwFlags As Integer) As Integer

        <PreserveSig>
        Function GetChunk(ByRef pStat As STAT_CHUNK) As Integer

        <PreserveSig>
        Function GetText(ByRef pcwcBuffer As UInteger, awcBuffer As IntPtr) As Integer

        <PreserveSig>
        Function GetValue(ByRef ppPropValue As IntPtr) As Integer

        <PreserveSig>
        Function BindRegion(origPos As IntPtr, ByRef riid As Guid, ByRef ppunk As IntPtr) As Integer

    End Interface

    ''' <summary>
    ''' GetChunk writes this struct directly, so field order and sizes, including the embedded
    ''' FULLPROPSPEC, must match the native layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure STAT_CHUNK
        Public idChunk As UInteger
        Public breakType As Integer
        Public flags As Integer
        Public locale As UInteger
        Public attribute As FULLPROPSPEC
        Public idChunkSource As UInteger
        Public cwcStartSource As UInteger
        Public cwcLenSource As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FULLPROPSPEC
        Public guidPropSet As Guid
        Public ulKind As UInteger
        Public propIdOrName As IntPtr
    End Structure

    <Flags>
    Private Enum IFILTER_INIT As Integer
        CANON_PARAGRAPHS = 1
        HARD_LINE_BREAKS = 2
        CANON_HYPHENS = 4
        CANON_SPACES = 8
        APPLY_INDEX_ATTRIBUTES = 16
        INDEXING_ONLY = 64
    End Enum

    Private Const CHUNK_TEXT As Integer = 1
    ''' <summary>
    ''' Hex literals with the high bit set are negative Integers in VB, so the rc &lt; 0 tests treat
    ''' them as failures; FILTER_S_LAST_TEXT is positive.
    ''' </summary>
    Private Const FILTER_E_END_OF_CHUNKS As Integer = &H80041700
    Private Const FILTER_E_NO_MORE_TEXT As Integer = &H80041701
    Private Const FILTER_E_NO_TEXT As Integer = &H80041705
    Private Const FILTER_E_EMBEDDING_UNAVAILABLE As Integer = &H80041707
    Private Const FILTER_E_LINK_UNAVAILABLE As Integer = &H80041708
    Private Const FILTER_S_LAST_TEXT As Integer = &H41709

#End Region

End Class
