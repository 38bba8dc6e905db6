' Draws up to two video textures with Direct3D onto one quad that fills a window control, and
' holds the two stream objects and the shared renderer that the rest of the program reaches
' through this module. InitDevice must run first. RenderScene then draws AV1's texture opaque and
' lays AV2's over it with alpha blending, each tinted by its own RGB factor. CloseAll releases
' both textures, the quad and the device. AV1 and AV2 must be assigned before RenderScene or
' CloseAll, since both read them.
Imports Microsoft.DirectX

Module Video
    Friend AV1 As AviStream_API
    Friend AV2 As AviStream_API
    Friend DX As VideoDX
End Module

Friend Class VideoDX
    ''' <summary>
    ''' In VB.NET all six are Integer. Each one passes to Color.FromArgb, so it must stay within 0
    ''' to 255. Under Modulate2X a value of 128 keeps the texture's channel about as it is, and 255
    ''' about doubles it.
    ''' </summary>
    Friend Red1, Green1, Blue1, Red2, Green2, Blue2 As Integer
    Friend m_Device As Microsoft.DirectX.Direct3D.Device
    Friend m_PresentParams As New Microsoft.DirectX.Direct3D.PresentParameters
    Private m_Vertices As Direct3D.VertexBuffer

    ''' <summary>
    ''' Creates the device on Ctrl and the quad that covers it. If the device can't be made,
    ''' m_Device stays Nothing and RenderScene draws nothing.
    ''' </summary>
    Friend Sub InitDevice(ByVal Ctrl As Control)
        m_PresentParams.Windowed = True
        m_PresentParams.SwapEffect = Direct3D.SwapEffect.Discard
        m_PresentParams.BackBufferFormat = Direct3D.Format.X8R8G8B8
        Try
            ' On failure the quad is never built, so CloseAll and RenderScene find Nothing and
            ' skip.
            m_Device = New Direct3D.Device(0, Direct3D.DeviceType.Hardware, Ctrl, Direct3D.CreateFlags.SoftwareVertexProcessing, m_PresentParams)
        Catch
            Return
        End Try

        ' Top-left, top-right, bottom-left, bottom-right: the order of the two-triangle strip.
        Dim W As Single = Ctrl.ClientSize.Width
        Dim H As Single = Ctrl.ClientSize.Height
        ' The quad is sized from the client area at this moment only. A later resize leaves it at
        ' the old size.
        m_Vertices = New Direct3D.VertexBuffer(GetType(Direct3D.CustomVertex.TransformedTextured), 4, m_Device, Direct3D.Usage.WriteOnly, Direct3D.CustomVertex.TransformedTextured.Format, Direct3D.Pool.Managed)
        ' Each vertex is (x, y, z, rhw, u, v) in screen pixels with rhw 1, so the whole texture
        ' spans the client area. For a 640x480 client the last vertex is (640, 480, 0, 1, 1, 1).
        m_Vertices.SetData(New Direct3D.CustomVertex.TransformedTextured() { _
            New Direct3D.CustomVertex.TransformedTextured(0, 0, 0, 1, 0, 0), _
            New Direct3D.CustomVertex.TransformedTextured(W, 0, 0, 1, 1, 0), _
            New Direct3D.CustomVertex.TransformedTextured(0, H, 0, 1, 0, 1), _
            New Direct3D.CustomVertex.TransformedTextured(W, H, 0, 1, 1, 1)}, 0, Direct3D.LockFlags.None)
    End Sub

    Friend Sub CloseAll()
        ' The stream textures are disposed here and set to Nothing, so RenderScene stops drawing
        ' them.
        If Not AV1.m_Texture Is Nothing Then AV1.m_Texture.Dispose() : AV1.m_Texture = Nothing
        If Not AV2.m_Texture Is Nothing Then AV2.m_Texture.Dispose() : AV2.m_Texture = Nothing
        If Not m_Vertices Is Nothing Then m_Vertices.Dispose() : m_Vertices = Nothing
        ' The device goes last, after the resources that were created on it.
        If Not m_Device Is Nothing Then m_Device.Dispose() : m_Device = Nothing
    End Sub

    Friend Sub ClearDevice()
        m_Device.Clear(Direct3D.ClearFlags.Target, Color.AliceBlue, 1.0F, 0)
    End Sub

    Friend Sub RenderScene()
        If m_Device Is Nothing Then Return
        Dim D As Microsoft.DirectX.Direct3D.Device = m_Device

        D.BeginScene()
        D.SamplerState(0).MagFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear
        ' Each output colour is texture colour times TextureFactor times 2, which is how the
        ' per-stream tints are applied.
        D.TextureState(0).ColorOperation = Microsoft.DirectX.Direct3D.TextureOperation.Modulate2X
        D.TextureState(0).ColorArgument1 = Microsoft.DirectX.Direct3D.TextureArgument.TextureColor
        D.TextureState(0).ColorArgument2 = Microsoft.DirectX.Direct3D.TextureArgument.TFactor

        If Not Video.AV1.m_Texture Is Nothing Then
            D.SetRenderState(Direct3D.RenderStates.TextureFactor, Color.FromArgb(Red1, Green1, Blue1).ToArgb())
            ' Blending is off, so the first stream overwrites the whole back buffer.
            D.RenderState.AlphaBlendEnable = False
            D.SetTexture(0, Video.AV1.m_Texture)
            D.VertexFormat = Direct3D.VertexFormats.Transformed Or Direct3D.VertexFormats.Texture1
            D.SetStreamSource(0, m_Vertices, 0)
            D.DrawPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 0, 2)
        End If

        If Not Video.AV2.m_Texture Is Nothing Then
            D.SetRenderState(Direct3D.RenderStates.TextureFactor, Color.FromArgb(Red2, Green2, Blue2).ToArgb())
            ' The result is source times source alpha plus destination times (1 minus source
            ' alpha), mixing AV2 over AV1.
            D.RenderState.AlphaBlendEnable = True
            D.RenderState.BlendOperation = Direct3D.BlendOperation.Add
            D.RenderState.SourceBlend = Direct3D.Blend.SourceAlpha
            D.RenderState.DestinationBlend = Direct3D.Blend.InvSourceAlpha
            D.SetTexture(0, Video.AV2.m_Texture)
            D.VertexFormat = Direct3D.VertexFormats.Transformed Or Direct3D.VertexFormats.Texture1
            D.SetStreamSource(0, m_Vertices, 0)
            D.DrawPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleStrip, 0, 2)
        End If

        D.EndScene()
        D.Present()
    End Sub

End Class
