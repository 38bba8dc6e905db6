' Opens the video stream of an AVI file through the avifil32 Video for Windows API and copies
' decoded frames into a Direct3D texture. LoadVideoFile first releases any earlier stream with
' CloseAll, then opens the stream, reads its length and duration, and decodes frame 0 to learn the
' bitmap header. SetVideoPosition maps a 0..1 position to a frame index.
' ShowVideoFrame_WithDirect3D then decodes that frame and hands it to CopyBitmapToTexture, which
' rebuilds m_Texture when size or bit depth change and copies the rows into it. Every stage shares
' the unmanaged handles m_ppavi, m_pGetFrame and m_pFrameData, where zero means not open, so a
' successful LoadVideoFile must come before any frame is shown.
Imports System.Runtime.InteropServices.Marshal


' -----------------------------------------------------------------------------------------------
'                               AVI load read and show
' -----------------------------------------------------------------------------------------------
Class AviStream_API
    ''' <summary>
    ''' Kept only so the load error message can name the file.
    ''' </summary>
    Private m_FileName As String = ""

    ' Parameters for the video
    Private m_VideoFramesCount As Integer
    ''' <summary>
    ''' Index chosen by SetVideoPosition and decoded by ShowVideoFrame_WithDirect3D; LoadVideoFile
    ''' resets it to 0.
    ''' </summary>
    Private m_VideoFrameCurrent As Integer
    Private m_VideoTimeSeconds As Single

    ' Objects needed for reading the video
    Private sw As New Stopwatch
    ''' <summary>
    ''' Raw avifil32 stream handle; zero means no stream is open, and the other methods test it
    ''' before use.
    ''' </summary>
    Private m_ppavi As Integer
    Private m_pGetFrame As Integer
    ''' <summary>
    ''' Points to the last decoded packed bitmap (header followed by pixels), owned by the GetFrame
    ''' object, so it is cleared whenever that object is closed.
    ''' </summary>
    Private m_pFrameData As Integer
    Private m_asInfo As AVI_STREAM_INFO
    ''' <summary>
    ''' Header copied from frame 0 at load time; its width, height, bit count and image size drive
    ''' every later texture copy.
    ''' </summary>
    Private m_bInfo As BITMAPINFO
    ''' <summary>
    ''' Bit depth the current texture was built for; a different depth forces the texture to be
    ''' rebuilt.
    ''' </summary>
    Private m_BitCount As Integer

    ' the Direct3D texture (created after loading the video)
    Friend m_Texture As Microsoft.DirectX.Direct3D.Texture

    ' -----------------------------------------------------------------------------------------------
    '                               API declarations
    ' -----------------------------------------------------------------------------------------------
    Private Const OF_SHARE_DENY_WRITE As Integer = &H20
    Private Declare Function AVIFileOpen Lib "avifil32" (ByRef ppfile As Integer, ByVal szFile As String, ByVal uMode As Integer, ByVal pclsidHandler As Integer) As Integer
    Private Declare Function AVIFileRelease Lib "avifil32" (ByVal pfile As Integer) As Integer
    Private Declare Function AVIFileInfo Lib "avifil32" Alias "AVIFileInfoA" (ByVal pfile As Integer, ByRef pAfi As AVI_FILE_INFO, ByVal afiSize As Integer) As Integer
    Private Declare Sub AVIFileInit Lib "avifil32" ()
    Private Declare Sub AVIFileExit Lib "avifil32" ()

    Public Declare Function AVIStreamOpenFromFile Lib "avifil32" Alias "AVIStreamOpenFromFileA" (ByRef ppavi As Integer, ByVal szFile As String, ByVal fccType As Integer, ByVal lParam As Integer, ByVal mode As Integer, ByVal pclsidHandler As Integer) As Integer
    Private Declare Function AVIStreamRelease Lib "avifil32" (ByVal ppavi As Integer) As Integer

    Private Declare Function AVIStreamBeginStreaming Lib "avifil32" (ByVal ppavi As Integer, ByVal StartFrame As Integer, ByVal EndFrame As Integer, ByVal speed As Integer) As Integer
    Private Declare Function AVIStreamEndStreaming Lib "avifil32" (ByVal ppavi As Integer) As Integer

    Public Declare Function AVIStreamGetFrameOpen Lib "avifil32" (ByVal ppavi As Integer, ByVal bihWanted As Short) As Integer
    Private Declare Function AVIStreamGetFrameClose Lib "avifil32" (ByVal pGetFrame As Integer) As Integer
    Private Declare Function AVIStreamGetFrame Lib "avifil32" (ByVal pGetFrame As Integer, ByVal position As Integer) As Integer

    Private Declare Function AVIStreamRead Lib "avifil32" (ByVal ppavi As Integer, ByVal startSample As Integer, ByVal nSamples As Integer, ByVal pBuffer As Integer, ByVal lenBuffer As Integer, ByVal ppBytes As Integer, ByVal ppSamples As Integer) As Integer
    Private Declare Function AVIStreamFindSample Lib "avifil32" (ByVal ppavi As Integer, ByVal lpos As Integer, ByVal lFlags As Integer) As Integer
    Private Declare Function AVIStreamLength Lib "avifil32" (ByVal ppavi As Integer) As Integer
    Private Declare Function AVIStreamSampleToTime Lib "avifil32" (ByVal ppavi As Integer, ByVal sample As Integer) As Integer
    Private Declare Function AVIStreamInfo Lib "avifil32" Alias "AVIStreamInfoA" (ByVal ppavi As Integer, ByRef pAsi As AVI_STREAM_INFO, ByVal asiSize As Integer) As Integer
    Private Declare Function AVIStreamReadFormat Lib "avifil32" (ByVal ppavi As Integer, ByVal lpos As Integer, ByVal lpFormat As Integer, ByVal lpcbformat As Integer) As Integer

    Private Declare Function mmioStringToFOURCC Lib "winmm.dll" Alias "mmioStringToFOURCCA" (ByVal sz As String, ByVal uFlags As Integer) As Integer
    ''' <summary>
    ''' Copies raw bytes between two Int32 addresses; used to move each bitmap row into the locked
    ''' texture.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByVal Destination As Int32, ByVal Source As Int32, ByVal Length As Int32)

    ''' <summary>
    ''' Passed to AVIStreamGetFrameOpen as the wanted format.
    ''' </summary>
    Private Const AVIGETFRAMEF_BESTDISPLAYFMT As Int32 = 1
    Private Const DIB_RGB_COLORS As Int32 = 0
    Private Const SRCCOPY As Int32 = &HCC0020




    ' ------------------------------------------------------------------------------
    ' Load the AVI file, create the video data textures 
    ' ------------------------------------------------------------------------------
    Friend Sub LoadVideoFile(ByVal name As String)

        ' Releasing first means loading a second file frees the old handles before m_ppavi is
        ' overwritten.
        CloseAll()

        Dim Res As Integer
        Try

            m_FileName = name

            ' Open the stream
            Res = AVIStreamOpenFromFile(m_ppavi, m_FileName, FourCC("vids"), 0, OF_SHARE_DENY_WRITE, 0)
            ' A non-zero result returns quietly with m_ppavi at zero, so later show calls do
            ' nothing; only exceptions reach the message box below.
            If Res <> 0 Then
                m_ppavi = 0
                Return
            End If

            ' Read information
            AVIStreamInfo(m_ppavi, m_asInfo, SizeOf(m_asInfo))
            m_VideoFramesCount = m_asInfo.dwLength
            ' Example: dwLength 300, dwScale 1, dwRate 30 gives 300 * 1 / 30 = 10 seconds; "/"
            ' divides in floating point, so fractional durations are kept.
            m_VideoTimeSeconds = m_VideoFramesCount * m_asInfo.dwScale / m_asInfo.dwRate
            ' dwLength               ' dwScale     ' dwRate    ' dwLength.dwScale/dwRate

            ' Open a stream for reading
            m_pGetFrame = AVIStreamGetFrameOpen(m_ppavi, AVIGETFRAMEF_BESTDISPLAYFMT)
            ' Without a decompressor m_pFrameData stays zero, and ShowVideoFrame_WithDirect3D
            ' returns early.
            If m_pGetFrame = 0 Then Return

            ' Prepare the buffer for extraction
            AVIStreamBeginStreaming(m_ppavi, 0, m_VideoFramesCount, 1000)

            ' Read FrameData 
            m_pFrameData = AVIStreamGetFrame(m_pGetFrame, 0)

            ' Read FrameData copy Header to BitmapInfo
            m_bInfo.bmiHeader = PtrToStructure(New IntPtr(m_pFrameData), m_bInfo.bmiHeader.GetType)
            ' Frame 0 has been decoded, and its header now in m_bInfo describes the layout used
            ' for all frames.
            m_VideoFrameCurrent = 0

        Catch
            ' Any exception from the interop or marshaling lands here; handles already opened stay
            ' until the next CloseAll.
            MsgBox("Can not load the file """ & m_FileName & """" & vbCrLf, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

    End Sub
    ' ------------------------------------------------------------------------------
    '   Clean up
    ' ------------------------------------------------------------------------------
    Friend Sub CloseAll()
        ' The order is: end streaming, close the decompressor, then release the stream. Each
        ' handle is zeroed after release, so a second call does nothing. m_Texture is left as it
        ' is.
        If m_ppavi <> 0 Then AVIStreamEndStreaming(m_ppavi)
        If m_pGetFrame <> 0 Then AVIStreamGetFrameClose(m_pGetFrame) : m_pGetFrame = 0
        If m_ppavi <> 0 Then AVIStreamRelease(m_ppavi) : m_ppavi = 0
        ' The decoded buffer belongs to the closed GetFrame object, so its pointer is cleared as
        ' well.
        m_pFrameData = 0
    End Sub

    ' --------------------------------------------------------------------------------
    '    Set the video position  Returns True if in new frame
    ' --------------------------------------------------------------------------------
    Friend Function SetVideoPosition(ByVal NormPos As Single) As Boolean
        ' Example with 100 frames: NormPos 0.25 gives 25. NormPos 1.0 gives 100, clamped below to
        ' 99. A negative position ends as 0. The Single-to-Integer conversion rounds to nearest,
        ' with halves going to even.
        Dim frame As Integer = NormPos * m_VideoFramesCount

        If frame > m_VideoFramesCount - 1 Then frame = m_VideoFramesCount - 1
        If frame < 0 Then frame = 0

        ' Returns True only when the index changes, so callers can skip decoding the same frame
        ' again.
        If frame <> m_VideoFrameCurrent Then
            m_VideoFrameCurrent = frame
            Return True
        End If
        Return False
    End Function

    ' ------------------------------------------------------------------------------
    '   Read frame data from the AVI and copy to video texture
    ' ------------------------------------------------------------------------------
    ' Note: Specific for 320*240 Xvid Video, 8 bpp
    ' Could be a problem for other Codecs, resolutions and bits per pixel
    ' ------------------------------------------------------------------------------
    Friend Sub ShowVideoFrame_WithDirect3D(ByVal DestCtrl As Control)
        If DestCtrl Is Nothing Then Return
        ' If the video was not loaded exit
        If m_ppavi = 0 Or m_pGetFrame = 0 Or m_pFrameData = 0 Then Return
        ' If decoding fails, the previous pointer is kept, so the texture keeps the last good
        ' frame. The header is not re-read; frame 0's dimensions are assumed.
        Dim pFrameData As Integer = AVIStreamGetFrame(m_pGetFrame, m_VideoFrameCurrent)
        If pFrameData = 0 Then Return
        m_pFrameData = pFrameData

        ' If the texture exists then preapre the texture
        CopyBitmapToTexture()

    End Sub
    ' ------------------------------------------------------------------------------
    '   Create the texture after reading frame data
    ' ------------------------------------------------------------------------------
    Private Sub CopyBitmapToTexture()
        ' if no Video.DX.m_Device Then exit
        If Video.DX.m_Device Is Nothing Then Return

        ' Get the video info
        Dim bmhdrPtr As Integer = m_pFrameData + SizeOf(m_bInfo.bmiHeader)
        ' Pixel bytes are read starting right after the 40-byte header, so no colour table is
        ' expected between header and pixels.
        Dim videoWidth = m_bInfo.bmiHeader.biWidth
        Dim videoHeight = m_bInfo.bmiHeader.biHeight
        Dim videoBitCount = m_bInfo.bmiHeader.biBitCount
        Dim videoSizeImage = m_bInfo.bmiHeader.biSizeImage
        ' If texture does not exists or does not matches video format (or if the video format has been changed) then create it again
        If (m_Texture Is Nothing) OrElse (videoWidth <> m_Texture.GetLevelDescription(0).Width OrElse videoHeight <> m_Texture.GetLevelDescription(0).Height) OrElse (videoBitCount <> m_BitCount) Then
            m_BitCount = videoBitCount
            ' Decide a format according to BitCount
            Dim formatTextureVideo As Microsoft.DirectX.Direct3D.Format = Video.DX.m_PresentParams.BackBufferFormat
            ' Not applies to the comparison. With 16-bit video and a back buffer that is not
            ' R5G6B5, A1R5G5B5 is used. Otherwise the back-buffer format is kept, with X8R8G8B8
            ' turned into A8R8G8B8 below.
            If Not formatTextureVideo = Microsoft.DirectX.Direct3D.Format.R5G6B5 And videoBitCount = 16 Then formatTextureVideo = Microsoft.DirectX.Direct3D.Format.A1R5G5B5
            Select Case formatTextureVideo
                Case Microsoft.DirectX.Direct3D.Format.X8R8G8B8
                    formatTextureVideo = Microsoft.DirectX.Direct3D.Format.A8R8G8B8
            End Select
            ' Create texture
            If Not m_Texture Is Nothing Then m_Texture.Dispose()
            ' Creates a single mip level in the managed pool; any previous texture was disposed
            ' just before.
            m_Texture = New Microsoft.DirectX.Direct3D.Texture(Video.DX.m_Device, videoWidth, videoHeight, 1, Microsoft.DirectX.Direct3D.Usage.SoftwareProcessing, formatTextureVideo, Microsoft.DirectX.Direct3D.Pool.Managed)
        End If

        ' Compute sizes
        If videoSizeImage <> 0 Then
            ' Only a non-zero biSizeImage is copied, because the row size is derived from it.
            Dim texDescription As Microsoft.DirectX.Direct3D.SurfaceDescription = m_Texture.GetLevelDescription(0)
            Dim texWidth As Integer = texDescription.Width
            Dim texHeight As Integer = texDescription.Height
            Dim pitch As Integer
            Dim d3dlr As Microsoft.DirectX.GraphicsStream = m_Texture.LockRectangle(0, Microsoft.DirectX.Direct3D.LockFlags.None, pitch)
            ' Description of d3dlr:
            ' d3dlr.InternalData   IntPtr - buffer = texture data
            Dim buffer As Integer = d3dlr.InternalData.ToInt32() 'pointer to texture data
            ' The pitch may exceed the visible row width. When pitch times height differs from the
            ' image size, nothing is copied but the lock is still released. Example: pitch 640 ×
            ' 240 rows = 153600, which matches.
            Dim textureByteSize As Integer = texHeight * pitch 'in bytes
            Dim nRows As Integer = videoHeight
            ' Example: 320×240 at 16 bpp has biSizeImage 153600, and 153600 / 240 = 640 bytes per
            ' row.
            Dim rowByteSize As Integer = CInt(videoSizeImage / nRows) 'in bytes

            ' The upside-down rows conversion is done in C# sample, here We Use this trick instead
            If videoSizeImage = textureByteSize Then 'IF 16 bbp OK!!!!!!!

                ' Starting at the last (upside-down) row.
                bmhdrPtr = bmhdrPtr + (nRows - 1) * rowByteSize

                ' Copy by rows.

                For i As Integer = 1 To nRows
                    ' Bitmap rows are stored bottom-up. The source starts at the last row and
                    ' steps back, while the destination steps forward by pitch, so the image lands
                    ' upright in the texture.
                    CopyMemory(buffer, bmhdrPtr, rowByteSize)
                    ' Updating positions.
                    bmhdrPtr = bmhdrPtr - rowByteSize
                    buffer = buffer + pitch
                Next
            End If
            ' Unlock from updating
            m_Texture.UnlockRectangle(0)
        End If
    End Sub
    ' ------------------------------------------------------------------------------
    Private Shared Function FourCC(ByVal text As String) As Integer
        ' mmioStringToFOURCC packs four characters into the Integer code that selects the stream
        ' type; "vids" selects video.
        Return mmioStringToFOURCC(text, 0)
    End Function
    ' ------------------------------------------------------------------------------
    Private Shared Function DecodeError(ByVal code As Integer) As String
        ' Only the low byte is kept. Example: &H80044065 becomes &H65, which maps to
        ' AVIERR_UNSUPPORTED.
        code = code And &HFF
        ' Default for unmatched codes; Str adds a leading space for non-negative values, so 5
        ' gives "Unknown Error 5".
        DecodeError = "Unknown Error" & Str(code)

        Select Case code
            Case &H65 : DecodeError = "AVIERR_UNSUPPORTED" ' AVIERR_UNSUPPORTED
            Case &H66 : DecodeError = "AVIERR_BADFORMAT" ' AVIERR_BADFORMAT
            Case &H67 : DecodeError = "AVIERR_MEMORY" ' AVIERR_MEMORY     
            Case &H68 : DecodeError = "AVIERR_INTERNAL" ' AVIERR_INTERNAL   
            Case &H69 : DecodeError = "AVIERR_BADFLAGS" ' AVIERR_BADFLAGS   
            Case &H6A : DecodeError = "AVIERR_BADPARAM" ' AVIERR_BADPARAM   
            Case &H6B : DecodeError = "AVIERR_BADSIZE" ' AVIERR_BADSIZE
            Case &H6C : DecodeError = "AVIERR_BADHANDLE" ' AVIERR_BADHANDLE  
            Case &H6D : DecodeError = "AVIERR_FILEREAD" ' AVIERR_FILEREAD   
            Case &H6E : DecodeError = "AVIERR_FILEWRITE" ' AVIERR_FILEWRITE  
            Case &H6F : DecodeError = "AVIERR_FILEOPEN" ' AVIERR_FILEOPEN   
            Case &H70 : DecodeError = "AVIERR_COMPRESSOR" ' AVIERR_COMPRESSOR 
            Case &H71 : DecodeError = "AVIERR_NOCOMPRESSOR" ' AVIERR_NOCOMPRESSOR
            Case &H72 : DecodeError = "AVIERR_READONLY" ' AVIERR_READONLY   
            Case &H73 : DecodeError = "AVIERR_NODATA" ' AVIERR_NODATA     
            Case &H74 : DecodeError = "AVIERR_BUFFERTOOSMALL" ' AVIERR_BUFFERTOOSMALL  
            Case &H75 : DecodeError = "AVIERR_CANTCOMPRESS" ' AVIERR_CANTCOMPRESS  
            Case &HC6 : DecodeError = "AVIERR_USERABORT" ' AVIERR_USERABORT  
            Case &HC7 : DecodeError = "AVIERR_ERROR" ' AVIERR_ERROR
        End Select
    End Function

    ' ------------------------------------------------------------------------------
    '   Structures
    ' ------------------------------------------------------------------------------
    Private Structure RGBQUAD
        ''' <summary>
        ''' One colour table entry, in blue, green, red, reserved byte order.
        ''' </summary>
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    Private Structure BITMAPINFOHEADER
        ''' <summary>
        ''' Fields follow the Win32 header order in sequential layout, giving a 40-byte block that
        ''' PtrToStructure reads straight from the frame buffer.
        ''' </summary>
        Dim biSize As Int32
        Dim biWidth As Int32
        Dim biHeight As Int32
        Dim biPlanes As Int16
        Dim biBitCount As Int16
        Dim biCompression As Int32
        Dim biSizeImage As Int32
        Dim biXPelsPerMeter As Int32
        Dim biYPelsPerMeter As Int32
        Dim biClrUsed As Int32
        Dim biClrImportant As Int32
    End Structure
    ''' <summary>
    ''' Only bmiHeader is filled; bmiColors is never read.
    ''' </summary>
    Private Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        Dim bmiColors As RGBQUAD
    End Structure
    ''' <summary>
    ''' Filled by AVIStreamInfo, with SizeOf of this structure as the size argument; dwLength,
    ''' dwScale and dwRate feed the frame count and duration.
    ''' </summary>
    Private Structure AVI_STREAM_INFO
        Dim fccType As Integer
        Dim fccHandler As Integer
        Dim dwFlags As Integer
        Dim dwCaps As Integer
        Dim wPriority As Short
        Dim wLanguage As Short
        Dim dwScale As Integer
        Dim dwRate As Integer
        Dim dwStart As Integer
        Dim dwLength As Integer
        Dim dwInitialFrames As Integer
        Dim dwSuggestedBufferSize As Integer
        Dim dwQuality As Integer
        Dim dwSampleSize As Integer
        Dim rcFrame As System.Drawing.Rectangle
        Dim dwEditCount As Integer
        Dim dwFormatChangeCount As Integer
        ''' <summary>
        ''' A fixed 64-character inline buffer, so the marshaled size covers the whole name field.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> _
        Public szName As String
    End Structure

    Private Structure AVI_FILE_INFO
        Dim dwMaxBytesPerSec As Integer
        Dim dwFlags As Integer
        Dim dwCaps As Integer
        Dim dwStreams As Integer
        Dim dwSuggestedBufferSize As Integer
        Dim dwWidth As Integer
        Dim dwHeight As Integer
        Dim dwScale As Integer
        Dim dwRate As Integer
        Dim dwLength As Integer
        Dim dwEditCount As Integer
        ''' <summary>
        ''' A 64-element inline character array, so the marshaled structure keeps a fixed size.
        ''' </summary>
        <VBFixedString(64), _
        System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64)> _
        Public szFileType() As Char
    End Structure

End Class
