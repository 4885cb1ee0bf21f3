Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Media

''' <summary>
''' setting up the Avi files the read the videos
''' </summary>
Public Class cAVI


    ''' <summary>
    ''' Handles are kept as Int32 values, and 0 means not held. The release code relies on that to
    ''' skip what was never acquired.
    ''' </summary>
    Private pAVIFile As Int32
    Private pAVIStream As Int32
    Private bih As cAVIDefs.BITMAPINFOHEADER
    Private pGetFrameObj As Int32
    Private pDIB As Int32
    Private numScans As Int16
    Private RGB_Sample As Byte()

    Private Const _framePixelSize As Int32 = 4
    Private _frameStreamSize As Int32
    Private _count As Int32
    ''' <summary>
    ''' Four-character code passed as fccType to ask AVIFileGetStream for a video stream.
    ''' </summary>
    Private Const streamtypeVIDEO As Int32 = &H73646976
    Private Const BI_RGB As Int32 = 0
    Private streamInfo As cAVIDefs.AVISTREAM_INFO = New cAVIDefs.AVISTREAM_INFO()
    Private firstFrame As Int32
    Private numFrames As Int32
    Private _speed As Long
    Private _frameWidth As Int32
    Private _frameHeight As Int32

    Private timeexpended As Int32
    Private frametime As Int32
    Private initialtime As Int32
    Private timelapse As Int32
    Private initcapture As Int32

    Dim aviOpen As Boolean = False
    Dim j As Int32 = 0

    Dim pixelPos As Int32
    Private Const RGBByteCount As Int16 = 3
    Private Const RGBAByteCount As Int16 = 4
    ''' <summary>
    ''' open video
    ''' </summary>
    ''' <param name="filename">the location of the video vile</param>
    ''' <returns>bool to indicate the success of the call</returns>
    ''' <remarks>we need to get the parameters of the Avi file so the vidoes can be extracted from it
    ''' using Api calls we extract information about the stream
    ''' </remarks>
    Public Function openVideo(ByVal filename As String) As Boolean

        ' closeStream's AVIFileExit balances this once the video is open.
        cAVIDefs.AVIFileInit()

        ' Any nonzero result is an error code. The handle is cleared so releaseHandles and
        ' closeStream skip it.
        Dim bRet As Int32 = cAVIDefs.AVIFileOpen(pAVIFile, filename, 32, 0)
        If bRet <> 0 Then
            pAVIFile = 0
            Return False
        End If

        ' Index 0 with the video type selects the first video stream. Other stream types are never
        ' opened.
        bRet = cAVIDefs.AVIFileGetStream(pAVIFile, pAVIStream, streamtypeVIDEO, 0)
        If bRet <> 0 OrElse pAVIStream = 0 Then
            releaseHandles()
            Return False
        End If
        firstFrame = cAVIDefs.AVIStreamStart(pAVIStream)
        numFrames = cAVIDefs.AVIStreamLength(pAVIStream)
        ' dwRate and dwScale must be positive because _speed, the frame rate dwRate / dwScale,
        ' scales the elapsed time in returnFrameBytes and divides the sample timestamp step.
        bRet = cAVIDefs.AVIStreamInfo(pAVIStream, streamInfo, Marshal.SizeOf(streamInfo))
        If bRet <> 0 OrElse streamInfo.dwRate <= 0 OrElse streamInfo.dwScale <= 0 Then
            releaseHandles()
            Return False
        End If

        ' Width and height are computed in Long, so a corrupt rectangle cannot overflow the
        ' subtraction.
        Dim width As Long = CLng(streamInfo.rcFrame.right) - CLng(streamInfo.rcFrame.left)
        Dim height As Long = CLng(streamInfo.rcFrame.bottom) - CLng(streamInfo.rcFrame.top)
        ' The bound keeps height * width * 4 within Int32, because _count and the RGBA buffer size
        ' are Int32. Example: width 1920 allows a height of at most 2147483647 \ 7680 = 279620.
        If width <= 0 OrElse height <= 0 OrElse height > Int32.MaxValue \ (width * _framePixelSize) Then
            releaseHandles()
            Return False
        End If
        ' Each 24-bit DIB row is padded up to a multiple of 4 bytes. Example: width 641 gives 641
        ' * 3 = 1923 bytes, rounded up to 1924.
        Dim rowStride As Long = (width * RGBByteCount + 3) And Not 3L

        ' Rounded to whole frames per second, and at least 1. Example: 30000 / 1001 gives 30.
        _speed = Math.Max(1L, CLng(streamInfo.dwRate / streamInfo.dwScale))

        ' The requested output is uncompressed 24-bit bottom-up RGB at the stream's own size.
        ' AVIStreamGetFrameOpen returns 0 if no decompressor can produce it.
        bih.biBitCount = 24
        bih.biClrImportant = 0
        bih.biClrUsed = 0
        bih.biCompression = BI_RGB
        bih.biHeight = CInt(height)
        bih.biPlanes = 1
        ' 40 is the byte size of BITMAPINFOHEADER, which matches the Pack=1 layout of the
        ' structure here.
        bih.biSize = 40
        bih.biWidth = CInt(width)
        bih.biXPelsPerMeter = 0
        bih.biYPelsPerMeter = 0
        ' biSizeImage includes the row padding. Example: 641 x 480 gives 1924 * 480 = 923520
        ' bytes.
        bih.biSizeImage = CInt(rowStride * height)

        _frameWidth = bih.biWidth
        _frameHeight = bih.biHeight
        'here we extract information from the headers to get at the bytes
        _count = _frameHeight * _frameWidth * _framePixelSize
        _frameStreamSize = _count

        numScans = IIf(_frameHeight > _frameWidth, _frameHeight, _frameWidth)


        pGetFrameObj = cAVIDefs.AVIStreamGetFrameOpen(pAVIStream, bih)
        If pGetFrameObj = 0 Then
            releaseHandles()
            Return False
        End If

        'the array is either going to be bih.biSizeImage - 1 for RGB or 
        'bih.biWidth * bih.biHeight * 4 for RGBA
        ReDim RGB_Sample(bih.biSizeImage - 1)

        ' initcapture = 1 makes the first returnFrameBytes call start the clock and return frame
        ' 0.
        frametime = 0
        timelapse = 30
        initcapture = 1

        ' aviOpen is set only after every handle is acquired, and returnFrameBytes does nothing
        ' until then.
        aviOpen = True

        Return True

    End Function


    ''' <summary>
    ''' returns Byte array of the current frame 
    ''' </summary>
    ''' <param name="outRGBASample">Byte Array</param>
    ''' <remarks>we use Api calls to grab the frames from thhe file to be outputted</remarks>
    Public Sub returnFrameBytes(ByRef outRGBASample As Byte())

        ' Each call returns the frame due by wall-clock time since playback started, not the next
        ' frame in order, so frames can repeat or be skipped.
        If Not aviOpen Then
            Return
        End If


        ' Time is measured in milliseconds from timeGetTime, counted from the first call after a
        ' (re)start.
        If (initcapture = 0) Then
            timeexpended = (cAVIDefs.timeGetTime - initialtime)
        Else
            frametime = 0
            timeexpended = 0
            initialtime = cAVIDefs.timeGetTime
        End If

        If (initcapture = 0) Then

            If (timelapse > 1000) Then

                frametime = frametime + 1

            Else
                ' Elapsed seconds times _speed (frames per second) gives the frame index. Example:
                ' 2500 ms with _speed 25 gives 2.5 * 25 = 62.5. Assigning the Double to the Int32
                ' rounds to the nearest integer, to even on a tie: 62.
                frametime = timeexpended / 1000 * _speed

                ' Past the last frame, frame 0 is shown and initcapture is set again, so the next
                ' call restarts the clock and playback loops.
                If (frametime >= numFrames) Then
                    frametime = 0
                    timelapse = 30
                    initcapture = 1
                End If
            End If
        Else
                initcapture = 0
        End If

        Try
            ' The result points to a packed DIB, a BITMAPINFOHEADER followed by the pixel bits, or
            ' is 0 when no frame could be decoded.
            pDIB = cAVIDefs.AVIStreamGetFrame(pGetFrameObj, frametime)
        Catch ex As Exception

        End Try

        If pDIB <> 0 Then

            ' The pixel bits follow the header directly, because the requested 24-bit format has
            ' no color table. Exactly biSizeImage bytes, padding included, are copied.
            Copy(pDIB + SizeOf(bih), RGB_Sample, 0, bih.biSizeImage)


            ' The output must hold a whole RGBA frame of frameSize bytes. Otherwise nothing is
            ' written and the caller's array keeps its old contents.
            If Not RGB_Sample Is Nothing AndAlso Not outRGBASample Is Nothing AndAlso outRGBASample.Length >= _frameStreamSize Then

                ' The padded stride is recovered from the buffer length, which openVideo sized as
                ' rowStride * height.
                Dim rowStride As Int32 = RGB_Sample.Length \ _frameHeight
                Dim i As Int32
                ' Rows are read from last to first because a DIB with positive biHeight is stored
                ' bottom-up, while the RGBA output is written top-down.
                For i = _frameHeight - 1 To 0 Step -1
                    For k As Int32 = 0 To _frameWidth - 1
                        pixelPos = (i * rowStride) + (k * RGBByteCount)
                        outRGBASample(j) = RGB_Sample(pixelPos)
                        outRGBASample(j + 1) = RGB_Sample(pixelPos + 1)
                        outRGBASample(j + 2) = RGB_Sample(pixelPos + 2)
                        'alpha channel
                        outRGBASample(j + 3) = 255

                        ' j runs across the whole frame and is a field, so it is reset to 0 once
                        ' the frame is done.
                        j = j + RGBAByteCount
                    Next

                Next


            End If

            'reset counter
            j = 0


        End If

    End Sub


    ''' <summary>
    ''' close the stream
    ''' closes the file
    ''' also cleans up the API calls
    ''' </summary>
    Private Sub releaseHandles()
        ' Releases in reverse order of acquisition (frame decoder, stream, file) and zeroes each
        ' handle, so a second call releases nothing twice.
        If pGetFrameObj <> 0 Then
            cAVIDefs.AVIStreamGetFrameClose(pGetFrameObj)
            pGetFrameObj = 0
        End If
        If pAVIStream <> 0 Then
            cAVIDefs.AVIStreamRelease(pAVIStream)
            pAVIStream = 0
        End If
        If pAVIFile <> 0 Then
            cAVIDefs.AVIFileRelease(pAVIFile)
            pAVIFile = 0
        End If
    End Sub

    Public Sub closeStream()

        ' The handles are released as in releaseHandles, followed by AVIFileExit for the library as
        ' a whole.
        releaseHandles()

        cAVIDefs.AVIFileExit()

        aviOpen = False

    End Sub

    ''' <summary>
    ''' The value must stay positive because it is the frame rate that gives the frame index and the
    ''' divisor of the sample duration. The getter narrows the Long field to Int32.
    ''' </summary>
    Public Property playSpeed() As Int32
        Get
            Return _speed
        End Get
        Set(ByVal Value As Int32)
            _speed = Value
        End Set
    End Property

    Public ReadOnly Property startFrame() As Int32
        Get
            Return firstFrame
        End Get
    End Property

    Public ReadOnly Property totalFrames() As Int32
        Get
            Return numFrames
        End Get
    End Property
    Public ReadOnly Property frameWidth() As Int32
        Get
            Return _frameWidth
        End Get
    End Property
    Public ReadOnly Property frameHeight() As Int32
        Get
            Return _frameHeight
        End Get
    End Property

    Public ReadOnly Property frameSize() As Int32
        Get
            Return _frameStreamSize
        End Get
    End Property
    Public ReadOnly Property IsAVIOpen() As Boolean
        Get
            Return aviOpen
        End Get
    End Property

End Class

''' <summary>
''' AVI class definitions
''' </summary>
Public Class cAVIDefs
#Region "AVI FILE PARSE"
    ''' <summary>
    ''' Open up and extract a particular stream from an AVI file.
    ''' </summary>
    ''' <param name="ppfile">Pointer to an AVIFILE object</param>
    ''' <param name="szFile">String containing the name of the file to open</param>
    ''' <param name="uMode">Specifies the way you want to open the file (READONLY = OF_READ = &H00000000 )</param>
    ''' <param name="pclsidHandler">Pass Null to use the standard file handler (AVIFILE uses this to specify a COM object for nonstandard file types.</param>
    ''' <returns>The return value is zero if the function is successful. Otherwise, it is an error code. Common error codes include:AVIERR_BADFORMAT - The file couldn't be read, either the file header was corrupted or the Indeo codec on the machine is not version two or later.
    ''' </returns>
    ''' <remarks>Before a program can start to use any of the functions in this library, they must call AVIFileInit. When you terminate your program, ensure that you called AVIFileExit. Failing to call this function or calling AVIFileExit too many times can have unexpected consequences</remarks>
    Public Declare Function AVIFileOpen Lib "avifil32.dll" _
                            (ByRef ppfile As Int32, _
                            ByVal szFile As String, _
                            ByVal uMode As Int32, _
                            ByVal pclsidHandler As Int32 _
                            ) As Int32

    ''' <summary>
    ''' Obtain the address of a stream interface that can be used to work with an open AVI stream. 
    ''' </summary>
    ''' <param name="pfile">Specifies the file containing the stream.</param>
    ''' <param name="ppavi">Address of stream interface</param>
    ''' <param name="fccType">FOUR character code indicating the type of stream required. If set to null (0) then the first stream of any type is returned</param>
    ''' <param name="lParam">Index of the stream you want starting at 0. Warning it is not actually the stream number</param>
    ''' <returns>The return value is zero if successful; otherwise, it is an error code. The function may return AVIERR_NODATA if there is no stream of the requested type.
    ''' </returns>
    ''' <remarks>Once finished with the stream you should call the AVIStreamRelease method.</remarks>
    Public Declare Function AVIFileGetStream Lib "avifil32.dll" ( _
                            ByVal pfile As Int32, _
                            ByRef ppavi As IntPtr, _
                            ByVal fccType As Int32, _
                            ByVal lParam As Int32 _
                                ) As Int32

    ''' <summary>
    ''' Returns the starting sample number for the stream.
    ''' </summary>
    ''' <param name="pavi">Handle to an open stream</param>
    ''' <returns>Integer containing the starting sample number for the stream, or -1 on error.</returns>
    ''' <remarks>Most streams start from zero</remarks>
    Public Declare Function AVIStreamStart Lib "avifil32.dll" ( _
                            ByVal pavi As Int32 _
                            ) As Int32

    ''' <summary>
    ''' Determine the length (for a given type of stream) of an AVI file.
    ''' </summary>
    ''' <param name="pavi">Address of an open stream.</param>
    ''' <returns>The length of the stream, in AVI time units, or -1 on error</returns>
    ''' <remarks>Length is measured in the units of the stream header's DWORD dwRate and dwScale members.</remarks>
    Public Declare Function AVIStreamLength Lib "avifil32.dll" ( _
                            ByVal pavi As Int32) As Int32

    ''' <summary>
    ''' Return the header information for an open stream.
    ''' </summary>
    ''' <param name="pAVIStream">Handle to an open stream.</param>
    ''' <param name="psi">Pointer to the structure to receive information about the stream.</param>
    ''' <param name="lSize">Size of the AVISTREAMINFO structure.</param>
    ''' <returns>The function returns zero if it is successful. Otherwise, it returns an error number.</returns>
    ''' <remarks>This function fills in the AVISTREAMINFO structure supplied with general information about the specified stream.</remarks>
    Public Declare Function AVIStreamInfo Lib "avifil32.dll" (ByVal pAVIStream As Int32, ByRef psi As AVISTREAM_INFO, ByVal lSize As Int32) As Int32

    ''' <summary>
    ''' Sets a decompressor or decompression filter for drawing a video stream. Additionally, it opens the decompressor or filter if it is not already open.
    ''' </summary>
    ''' <param name="pAVIStream">Pointer to the stream to be decompressed or filtered.</param>
    ''' <param name="bih">Pointer to the requested format to be used as the output data.</param>
    ''' <returns>Returns a nonzero value that identifies the open video decompressor or filter, or NULL if no compatible decompressor could be found.</returns>
    Public Declare Function AVIStreamGetFrameOpen Lib "avifil32.dll" (ByVal pAVIStream As IntPtr, ByRef bih As BITMAPINFOHEADER) As Int32

    ''' <summary>
    ''' Closes an object returned by the AVIStreamGetFrameOpen function, removes all accounting structures, and frees resources.
    ''' </summary>
    ''' <param name="pGetFrameObj">Pointer to a AVIGETFRAME structure returned from a call to the AVIStreamGetFrameOpen function.</param>
    ''' <returns>Returns zero if successful; otherwise, it returns an error number.</returns>
    ''' <remarks>An application must call this function when it is finished with the AVIStreamGetFrameOpen function and, preferably, before closing the file and/or terminating, thus conserving resources and maintaining modularity.</remarks>
    Public Declare Function AVIStreamGetFrameClose Lib "avifil32.dll" (ByVal pGetFrameObj As Int32) As Int32

    ''' <summary>
    ''' Returns the address of a decompressed video frame.
    ''' </summary>
    ''' <param name="pGetFrameObj">Pointer to a AVIGETFRAME structure returned from a call to the AVIStreamGetFrameOpen function.</param>
    ''' <param name="lPos">Specifies an LONG containing the desired frame position.</param>
    ''' <returns>Returns the LPBITMAPINFOHEADER of the requested frame.</returns>
    ''' <remarks>If the return value is zero an error has occurred.</remarks>
    Public Declare Function AVIStreamGetFrame Lib "avifil32.dll" (ByVal pGetFrameObj As Int32, ByVal lPos As Int32) As Int32

    ''' <summary>
    ''' Release an open AVI stream.
    ''' </summary>
    ''' <param name="aviStream">Handle to an open stream.</param>
    ''' <returns>The function returns zero if it is successful. Otherwise, it returns an error number.</returns>
    Public Declare Function AVIStreamRelease Lib "avifil32.dll" (ByVal aviStream As IntPtr) As Int32

    ''' <summary>
    ''' AVIFileRelease releases a file opened previously with AVIFileOpen.
    ''' </summary>
    ''' <param name="pfile">Handle to an open AVI file</param>
    ''' <returns>The return value is zero if the function is successful. Otherwise, it is an error code.</returns>
    Public Declare Function AVIFileRelease Lib "avifil32.dll" ( _
                            ByVal pfile As Int32 _
                            ) As Int32

    ''' <summary>
    ''' AVIFileExit is called to free up any resources allocated by AVIFileInit. In particular, AVIFileExit releases AVIFile(the standard file handler) and initiates shutdown of the AVI library if no further AVI services are needed. AVIFileExit should be called exactly once for each call to AVIFileInit(including any that take place during class registration).
    ''' </summary>
    ''' <remarks>AVIFileExit should be called exactly once for each call to AVIFileInit (including any that takes place during class registration.</remarks>
    Public Declare Sub AVIFileExit Lib "avifil32.dll" ()

    ''' <summary>
    ''' Initializes the AVI file library before its first use. Each call should be balanced by one
    ''' AVIFileExit.
    ''' </summary>
    Public Declare Sub AVIFileInit Lib "avifil32.dll" ()
#End Region

#Region "API CONVERSION"

    Public Declare Function SelectObject Lib "gdi32.dll" ( _
                            ByVal hdc As Int32, _
                            ByVal hObject As Int32 _
                                    ) As Int32

    Public Declare Function GetDC Lib "user32.dll" ( _
                            ByVal hwnd As Int32 _
                            ) As Int32

    Public Declare Function CreateCompatibleDC Lib "gdi32.dll" ( _
                            ByVal hdc As Int32 _
                            ) As Int32

    Public Declare Function DeleteDC Lib "gdi32.dll" ( _
                            ByVal hdc As Int32 _
                            ) As Int32

    Public Declare Function ReleaseDC Lib "user32.dll" ( _
                            ByVal hwnd As Int32, _
                            ByVal hdc As Int32 _
                            ) As Int32

    Public Declare Function timeGetTime Lib "winmm.dll" ( _
                            ) As Int32

#End Region

    '
    '  AVI API Structures
    '

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
            Public Structure BITMAPINFOHEADER
        <MarshalAs(UnmanagedType.U4)> _
                    Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        <MarshalAs(UnmanagedType.U4)> _
                    Public biCompression As Int32
        <MarshalAs(UnmanagedType.U4)> _
                    Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        <MarshalAs(UnmanagedType.U4)> _
                    Public biClrUsed As Int32
        <MarshalAs(UnmanagedType.U4)> _
                    Public biClrImportant As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure AVISTREAM_INFO

        <MarshalAs(UnmanagedType.U4)> Public fccType As Int32
        <MarshalAs(UnmanagedType.U4)> Public fccHandler As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwFlags As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwCaps As Int32
        <MarshalAs(UnmanagedType.U2)> Public wPriority As Int16
        <MarshalAs(UnmanagedType.U2)> Public wLanguage As Int16
        <MarshalAs(UnmanagedType.U4)> Public dwScale As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwRate As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwStart As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwLength As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwInitialFrames As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwSuggestedBufferSize As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwQuality As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwSampleSize As Int32
        Public rcFrame As cAVIDefs.RECT
        <MarshalAs(UnmanagedType.U4)> Public dwEditCount As Int32
        <MarshalAs(UnmanagedType.U4)> Public dwFormatChangeCount As Int32
        <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U2, SizeConst:=64)> Public szName As Int16()

    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure RECT

        <MarshalAs(UnmanagedType.U4)> Public left As Int32
        <MarshalAs(UnmanagedType.U4)> Public top As Int32
        <MarshalAs(UnmanagedType.U4)> Public right As Int32
        <MarshalAs(UnmanagedType.U4)> Public bottom As Int32

    End Structure

    Public Structure BITMAPFILEHEADER

        Public bfType As Int32

        'a two letter code identifying the type of file. File must start with the two bytes 42h and 4Dh, which are the letters BM (for Bitmap).

        Public bfSize As Int32

        'four byte (4 bytes, double word) integer representing the total file size in bytes.

        Public bfReserved1 As Int32

        'two byte integer reserved for future usage. Must be zero.

        Public bfReserved2 As Int32

        'two byte integer reserved for future usage. Must be zero.

        Public bfOffBits As Int32

        'four byte integer identifying the bitmap image offset in bytes. Address where the bitmap bits can be found. Equals to the sum of the file header size (14 bytes) and the information header size
    End Structure

    Public Structure BITMAPINFO

        'The information block (40 bytes) contains information about the image dimensions, compression, number of bits per pixel, etc.

        'for a 24 bit per pixel this is the begining of the color data!

        Public bmiHeader As BITMAPINFOHEADER

        'Presence and kind of color table depends on the number of bits per pixel (BitCount).

        'If BitCount is 0 (not present in the BITMAPINFOHDR) then the color table is presented in JPEG or PNG format.

        'If BitCount is 1, 4, 8 then the color table represents the pallette as array of RGBQUAD with one to 256 values (1024 bytes maximum). The larger BitCount is, the smaller the maximum number of colors in the table is (2 for BitCount=1, 16 for BitCount=4 and 256 for BitCount=8).

        Public bmiColors As RGBQUAD
    End Structure


    Public Structure BITMAP
        Public bmType As Int32
        Public bmWidth As Int32
        Public bmHeight As Int32
        Public bmWidthBytes As Int32
        Public bmPlanes As Int16
        Public bmBitsPixel As Int16
        Public bmBits As Int32
    End Structure

    Public Structure RGBQUAD

        'The color table consists of an array of RGBQUAD objects.

        ' these are represented in little endian(least significant byte first) order!

        Public Red As Byte

        Public Green As Byte

        Public Blue As Byte

        Public Reserved As Byte         ' Reserved (must be 0).

    End Structure

End Class
''' <summary>
''' Exposes the decoded AVI as an uncompressed RGBA video stream. startVideo must run before the
''' media element opens this source, because OpenMediaAsync reads the frame size from avi.
''' </summary>
Public Class MyDerivedMediaStreamSource
        Inherits MediaStreamSource

    Private _videoDesc As MediaStreamDescription
    Private _timeStamp As Long = 0

    Private _stream As New IO.MemoryStream()
    Private _offset As Int32 = 0

    Dim emptyDictionary As New Dictionary(Of MediaSampleAttributeKeys, String)
    Dim RGBA_Sample As Byte()

    Dim avi As New cAVI

    Protected Overrides Sub OpenMediaAsync()
        ' Report that the source is ready to send data by
        ' creating the list of important metadata
        Dim mediaStreamDescriptions = New List(Of MediaStreamDescription)
        Dim videoStreamAttributes = New Dictionary(Of MediaStreamAttributeKeys, String)
        Dim sourceAttributes As New Dictionary(Of MediaSourceAttributesKeys, String)


        ' Width and height must match the decoded frame, so that each sample of frameSize bytes is
        ' exactly one picture.
        videoStreamAttributes(MediaStreamAttributeKeys.VideoFourCC) = "RGBA"
        videoStreamAttributes(MediaStreamAttributeKeys.Height) = avi.frameHeight.ToString
        videoStreamAttributes(MediaStreamAttributeKeys.Width) = avi.frameWidth.ToString

        _videoDesc = New MediaStreamDescription(MediaStreamType.Video, videoStreamAttributes)
        mediaStreamDescriptions.Add(_videoDesc)

        ' Report that the source is ready to send data by
        ' reporting that the MediaStreamSource is initialized
        ' and ready to receive AudioSample, VideoSample, and
        ' GetSampleAsync requests

        sourceAttributes(MediaSourceAttributesKeys.Duration) = TimeSpan.FromSeconds(0).Ticks.ToString()
        ' Seeking is reported as unsupported, and SeekAsync only acknowledges the requested time.
        sourceAttributes(MediaSourceAttributesKeys.CanSeek) = False.ToString

        ReportOpenMediaCompleted(sourceAttributes, mediaStreamDescriptions)

    End Sub

    ''' <summary>
    ''' Only video samples are produced, because no audio stream is described in OpenMediaAsync.
    ''' </summary>
    Protected Overrides Sub GetSampleAsync(ByVal mediaStreamType As MediaStreamType)

        If mediaStreamType = MediaStreamType.Video Then

            retrieveSample()

        End If
    End Sub


    Protected Overrides Sub SeekAsync(ByVal seekToTime As Long)
        ReportSeekCompleted(seekToTime)

    End Sub

    Protected Overrides Sub GetDiagnosticAsync(ByVal diagnosticKind As MediaStreamSourceDiagnosticKind)
    End Sub

    Protected Overrides Sub SwitchMediaStreamAsync(ByVal mediaStreamDescription As MediaStreamDescription)
        'we cannot switch streams with this type of "MediaStreamSource"
    End Sub

    Protected Overrides Sub CloseMedia()
        If avi.IsAVIOpen Then
            avi.closeStream()
        End If

    End Sub
    Public Sub closeStream()
        CloseMedia()
    End Sub

    Private Sub retrieveSample()

        avi.returnFrameBytes(RGBA_Sample)

        Try
            Dim _sample As New Sample

            _sample.sampleBuffer = RGBA_Sample
            _sample.sampleTime = Date.Now

            _offset = 0

            ' One MemoryStream is rewound and overwritten for every sample, so every sample starts
            ' at offset 0 and is frameSize bytes long.
            _stream.Seek(0, System.IO.SeekOrigin.Begin)
            _stream.Write(_sample.sampleBuffer, 0, avi.frameSize)

            Dim videoSample As New MediaStreamSample(_videoDesc, _stream, _offset, avi.frameSize, _timeStamp, emptyDictionary)

            ' Timestamps advance by one frame period in 100 ns ticks. Example: playSpeed 25 gives
            ' 0.04 s, which is 400000 ticks.
            _timeStamp += TimeSpan.FromSeconds(1 / avi.playSpeed).Ticks

            ' Report that the sample has been prepared
            ReportGetSampleCompleted(videoSample)
        Catch ex As Exception
            ReportErrorOccurred(ex.Message)
        End Try

    End Sub

    Public Function startVideo(ByVal fname As String) As Boolean

        Dim opened As Boolean = avi.openVideo(fname)
        ' The buffer is sized from frameSize. If openVideo fails on a fresh instance, frameSize is
        ' 0 and the array is empty.
        ReDim RGBA_Sample(avi.frameSize - 1)
        Return opened

    End Function

End Class
''' <summary>
''' Pairs a frame buffer with the wall-clock time it was taken. sampleBuffer holds a reference to
''' the caller's array.
''' </summary>
Public Class Sample
    Private Time As DateTime

    Public Property sampleTime() As DateTime
        Get
            Return Time
        End Get
        Set(ByVal Value As DateTime)
            Time = Value
        End Set
    End Property

    Private Buffer As Byte()
    Public Property sampleBuffer() As Byte()
        Get
            Return Buffer
        End Get
        Set(ByVal Value As Byte())
            Buffer = Value
        End Set
    End Property
End Class
