' -----------------------------------------------------------------------------------------------
'   Stand-in for Managed DirectX (the assembly Microsoft.DirectX), which can't be had here.
'   It is not a renderer: it holds only the types and members that FenleMex calls. A Texture
'   keeps its pixels in memory below 2 GiB, because FenleMex copies into it with Int32
'   addresses. Present fills the device's window with the colour of the last Clear, then paints
'   each texture drawn since BeginScene onto it, stretched, in draw order, with no tint and no
'   blending. Render, sampler and texture states are only kept.
' -----------------------------------------------------------------------------------------------

''' <summary>
''' Memory handed out by Texture.LockRectangle; InternalData is its address.
''' </summary>
Public Class GraphicsStream
    Private ReadOnly m_Data As IntPtr
    Friend Sub New(ByVal Data As IntPtr)
        m_Data = Data
    End Sub
    Public ReadOnly Property InternalData As IntPtr
        Get
            Return m_Data
        End Get
    End Property
End Class

Namespace Direct3D

    Public Enum Format
        A8R8G8B8 = 21
        X8R8G8B8 = 22
        R5G6B5 = 23
        A1R5G5B5 = 25
    End Enum
    Public Enum Usage
        [WriteOnly] = 8
        SoftwareProcessing = 16
    End Enum
    Public Enum Pool
        Managed = 1
    End Enum
    Public Enum LockFlags
        None = 0
    End Enum
    Public Enum ClearFlags
        Target = 1
    End Enum
    Public Enum TextureFilter
        Linear = 2
    End Enum
    Public Enum TextureOperation
        Modulate2X = 5
    End Enum
    Public Enum TextureArgument
        TFactor = 3
        TextureColor = 2
    End Enum
    Public Enum RenderStates
        TextureFactor = 60
    End Enum
    Public Enum BlendOperation
        Add = 1
    End Enum
    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum
    <Flags()> Public Enum VertexFormats
        Transformed = 4
        Texture1 = 256
    End Enum
    Public Enum PrimitiveType
        TriangleStrip = 5
    End Enum
    Public Enum SwapEffect
        Discard = 1
    End Enum
    Public Enum DeviceType
        Hardware = 1
    End Enum
    <Flags()> Public Enum CreateFlags
        SoftwareVertexProcessing = 32
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public BackBufferFormat As Format
    End Class

    Public Structure SurfaceDescription
        Public Width As Integer
        Public Height As Integer
    End Structure

    Public Class SamplerStateManager
        Public Property MagFilter As TextureFilter
    End Class

    Public Class TextureState
        Public Property ColorOperation As TextureOperation
        Public Property ColorArgument1 As TextureArgument
        Public Property ColorArgument2 As TextureArgument
    End Class

    Public Class RenderStateManager
        Public Property AlphaBlendEnable As Boolean
        Public Property BlendOperation As BlendOperation
        Public Property SourceBlend As Blend
        Public Property DestinationBlend As Blend
    End Class

    Public Class CustomVertex
        Public Structure TransformedTextured
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Texture1
            Public X, Y, Z, Rhw, Tu, Tv As Single
            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal rhwvalue As Single, ByVal u As Single, ByVal v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Rhw = rhwvalue : Tu = u : Tv = v
            End Sub
        End Structure
    End Class

    Public Class VertexBuffer
        Implements IDisposable
        Private m_Data As Object
        ''' <summary>
        ''' The arguments are ignored and no vertex memory is made, whereas Managed DirectX creates
        ''' a buffer for numVerts vertices on the device.
        ''' </summary>
        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
        End Sub
        Public Sub SetData(ByVal data As Object, ByVal lockAtOffset As Integer, ByVal flags As LockFlags)
            m_Data = data
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Data = Nothing
        End Sub
    End Class

    Public Class BaseTexture
    End Class

    Public Class Texture
        Inherits BaseTexture
        Implements IDisposable

        Private Declare Function mmap Lib "libc" (ByVal addr As IntPtr, ByVal length As IntPtr, ByVal prot As Integer, ByVal flags As Integer, ByVal fd As Integer, ByVal offset As IntPtr) As IntPtr
        Private Declare Function munmap Lib "libc" (ByVal addr As IntPtr, ByVal length As IntPtr) As Integer
        Private Const PROT_READ_WRITE As Integer = 3
        Private Const MAP_PRIVATE_ANONYMOUS As Integer = &H22

        Private ReadOnly m_Width, m_Height, m_Pitch As Integer
        Private ReadOnly m_Format As Format
        Private m_Memory As IntPtr

        ''' <summary>
        ''' The device, numLevels, usage and pool arguments are ignored and one level is made in
        ''' process memory. Managed DirectX instead creates the texture through the device, with the
        ''' levels and pool asked for.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal numLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            m_Width = width
            m_Height = height
            m_Format = format
            If format = Format.A8R8G8B8 Or format = Format.X8R8G8B8 Then m_Pitch = 4 * width Else m_Pitch = 2 * width
            ' A low hint address without MAP_FIXED; a result at or above 2 GiB is given back and the
            ' next hint is tried.
            Dim Size As New IntPtr(CLng(m_Pitch) * height)
            For Hint As Long = &H10000000L To &H70000000L Step &H1000000L
                Dim p As IntPtr = mmap(New IntPtr(Hint), Size, PROT_READ_WRITE, MAP_PRIVATE_ANONYMOUS, -1, IntPtr.Zero)
                If p.ToInt64() = -1 Then Continue For
                If p.ToInt64() + Size.ToInt64() <= Integer.MaxValue Then m_Memory = p : Return
                munmap(p, Size)
            Next
            Throw New OutOfMemoryException("No texture memory below 2 GiB")
        End Sub

        Public Function GetLevelDescription(ByVal level As Integer) As SurfaceDescription
            Return New SurfaceDescription With {.Width = m_Width, .Height = m_Height}
        End Function

        Public Function LockRectangle(ByVal level As Integer, ByVal flags As LockFlags, ByRef pitch As Integer) As GraphicsStream
            pitch = m_Pitch
            Return New GraphicsStream(m_Memory)
        End Function

        ''' <summary>
        ''' The body is empty, so the address from LockRectangle stays usable afterwards. In Managed
        ''' DirectX, unlocking ends the access that the lock gave.
        ''' </summary>
        Public Sub UnlockRectangle(ByVal level As Integer)
        End Sub

        ''' <summary>
        ''' The pixels as a bitmap over the texture's memory, alpha left out.
        ''' </summary>
        Friend Function ToBitmap() As Bitmap
            Dim pf As Imaging.PixelFormat
            Select Case m_Format
                Case Format.R5G6B5 : pf = Imaging.PixelFormat.Format16bppRgb565
                Case Format.A1R5G5B5 : pf = Imaging.PixelFormat.Format16bppRgb555
                Case Else : pf = Imaging.PixelFormat.Format32bppRgb
            End Select
            Return New Bitmap(m_Width, m_Height, m_Pitch, pf, m_Memory)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Memory <> IntPtr.Zero Then munmap(m_Memory, New IntPtr(CLng(m_Pitch) * m_Height))
            m_Memory = IntPtr.Zero
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly m_Window As Control
        Private m_ClearColor As Color = Color.Black
        Private ReadOnly m_Drawn As New List(Of Texture)
        Private m_Texture As BaseTexture
        Private ReadOnly m_Samplers As New Dictionary(Of Integer, SamplerStateManager)
        Private ReadOnly m_TextureStates As New Dictionary(Of Integer, TextureState)
        Private ReadOnly m_RenderStates As New Dictionary(Of RenderStates, Integer)

        ''' <summary>
        ''' Only the window is kept and no device is created. In Managed DirectX the adapter, device
        ''' type, flags and parameters are used to create a Direct3D device, which throws when that
        ''' fails.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As Control, ByVal behaviorFlags As CreateFlags, ByVal ParamArray presentationParameters() As PresentParameters)
            If renderWindow Is Nothing Then Throw New ArgumentNullException(NameOf(renderWindow))
            m_Window = renderWindow
        End Sub

        Public ReadOnly Property RenderState As New RenderStateManager
        Public Property VertexFormat As VertexFormats

        Public ReadOnly Property SamplerState(ByVal index As Integer) As SamplerStateManager
            Get
                If Not m_Samplers.ContainsKey(index) Then m_Samplers(index) = New SamplerStateManager
                Return m_Samplers(index)
            End Get
        End Property

        Public ReadOnly Property TextureState(ByVal index As Integer) As TextureState
            Get
                If Not m_TextureStates.ContainsKey(index) Then m_TextureStates(index) = New TextureState
                Return m_TextureStates(index)
            End Get
        End Property

        Public Sub SetRenderState(ByVal state As RenderStates, ByVal value As Integer)
            m_RenderStates(state) = value
        End Sub

        ''' <summary>
        ''' The stage is ignored and one texture is kept for all stages. Managed DirectX keeps a
        ''' texture per stage.
        ''' </summary>
        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As BaseTexture)
            m_Texture = texture
        End Sub

        ''' <summary>
        ''' The body is empty, so no vertex buffer is bound. In Managed DirectX, DrawPrimitives then
        ''' reads its vertices from the bound buffer.
        ''' </summary>
        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
        End Sub

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            m_ClearColor = color
        End Sub

        Public Sub BeginScene()
            m_Drawn.Clear()
        End Sub

        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
            If TypeOf m_Texture Is Texture Then m_Drawn.Add(CType(m_Texture, Texture))
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
            If m_Window.IsDisposed OrElse m_Window.ClientSize.Width = 0 OrElse m_Window.ClientSize.Height = 0 Then Return
            Dim Area As New Rectangle(Point.Empty, m_Window.ClientSize)
            Using Frame As New Bitmap(Area.Width, Area.Height), g As Graphics = Graphics.FromImage(Frame)
                g.Clear(m_ClearColor)
                For Each t As Texture In m_Drawn
                    Using b As Bitmap = t.ToBitmap()
                        g.DrawImage(b, Area)
                    End Using
                Next
                Using w As Graphics = m_Window.CreateGraphics()
                    w.DrawImageUnscaled(Frame, 0, 0)
                End Using
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Drawn.Clear()
            m_Texture = Nothing
        End Sub
    End Class

End Namespace
