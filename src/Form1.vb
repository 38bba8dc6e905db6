Imports System.Collections.ObjectModel

Public Class Form1
    Friend Enum VideoModes
        Normal
        Large
    End Enum

    ' Read and written by Load_INI and Save_INI.
    Friend VideoMode As VideoModes = VideoModes.Normal
    Friend NormalLocation As Point
    Friend LargeLocation As Point
    Friend NormalSize As Size
    Friend LargeSize As Size
    Friend VideoFile1_Index As Integer
    ''' <summary>
    ''' Not kept by Save_INI, so stream 2 starts at its first file.
    ''' </summary>
    Friend VideoFile2_Index As Integer

    Private BlankCursor As Cursor

    ' -----------------------------------------------------------------------------------------------
    '   Start and end
    ' -----------------------------------------------------------------------------------------------
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Text = AppTitleAndVersion()
        AV1 = New AviStream_API
        AV2 = New AviStream_API
        DX = New VideoDX
        ReadVideoFileNames1()
        ReadVideoFileNames2()

        ' The change handlers do nothing while Load_INI sets the controls.
        EventsAreEnabled = False
        Load_INI()
        EventsAreEnabled = True
        ' Load_INI gave the bounds; only the saved mode's look is applied.
        Dim R As Rectangle = Bounds
        ApplyVideoModeLook()
        Bounds = R

        DX.InitDevice(pic_Video)
        If chk_Enable1.Checked Then LoadStream(AV1, VideoFileNames1, VideoFile1_Index, tk_Position1)
        If chk_Enable2.Checked Then LoadStream(AV2, VideoFileNames2, VideoFile2_Index, tk_Position2)
        tmr_Video.Enabled = True
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        tmr_Video.Enabled = False
        Save_INI()
        DX.CloseAll()
        AV1.CloseAll()
        AV2.CloseAll()
    End Sub

    ' -----------------------------------------------------------------------------------------------
    '   Streams
    ' -----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Loads Files(Index), with Index clamped to the list, and shows its frame at the track bar's
    ''' position at once. A missing folder or an empty list leaves the stream empty.
    ''' </summary>
    Private Sub LoadStream(ByVal AV As AviStream_API, ByVal Files As ReadOnlyCollection(Of String), ByRef Index As Integer, ByVal tk As TrackBar)
        ReleaseStream(AV)
        If Files Is Nothing OrElse Files.Count = 0 Then Return
        Index = Math.Max(0, Math.Min(Index, Files.Count - 1))
        AV.LoadVideoFile(Files(Index))
        AV.SetVideoPosition(tk.Value / tk.Maximum)
        AV.ShowVideoFrame_WithDirect3D(pic_Video)
    End Sub

    ''' <summary>
    ''' Closes the stream and releases its texture, so that RenderScene leaves it out.
    ''' </summary>
    Private Sub ReleaseStream(ByVal AV As AviStream_API)
        AV.CloseAll()
        If Not AV.m_Texture Is Nothing Then AV.m_Texture.Dispose() : AV.m_Texture = Nothing
    End Sub

    Private Sub EnableStream(ByVal chk As CheckBox, ByVal AV As AviStream_API, ByVal Files As ReadOnlyCollection(Of String), ByRef Index As Integer, ByVal tk As TrackBar)
        If Not EventsAreEnabled Then Return
        If chk.Checked Then
            LoadStream(AV, Files, Index, tk)
        Else
            ReleaseStream(AV)
            If Not DX.m_Device Is Nothing Then DX.ClearDevice()
        End If
    End Sub

    Private Sub chk_Enable1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Enable1.CheckedChanged
        EnableStream(chk_Enable1, AV1, VideoFileNames1, VideoFile1_Index, tk_Position1)
    End Sub

    Private Sub chk_Enable2_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Enable2.CheckedChanged
        EnableStream(chk_Enable2, AV2, VideoFileNames2, VideoFile2_Index, tk_Position2)
    End Sub

    Private Sub tmr_Video_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr_Video.Tick
        If chk_Enable1.Checked Then
            FollowSlots(AV1, VideoFileNames1, VideoFile1_Index, tk_Position1, txt_SlotIn1, txt_SlotChange1)
            DX.Red1 = SlotTint(txt_SlotRed1)
            DX.Green1 = SlotTint(txt_SlotGreen1)
            DX.Blue1 = SlotTint(txt_SlotBlue1)
            PlayStream(AV1, tk_Position1)
        End If
        If chk_Enable2.Checked Then
            FollowSlots(AV2, VideoFileNames2, VideoFile2_Index, tk_Position2, txt_SlotIn2, txt_SlotChange2)
            DX.Red2 = SlotTint(txt_SlotRed2)
            DX.Green2 = SlotTint(txt_SlotGreen2)
            DX.Blue2 = SlotTint(txt_SlotBlue2)
            PlayStream(AV2, tk_Position2)
        End If
        DX.RenderScene()
    End Sub

    Private Sub PlayStream(ByVal AV As AviStream_API, ByVal tk As TrackBar)
        If AV.SetVideoPosition(tk.Value / tk.Maximum) Then AV.ShowVideoFrame_WithDirect3D(pic_Video)
    End Sub

    ' -----------------------------------------------------------------------------------------------
    '   Slots
    ' -----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' True when the box holds a whole number from 0 to 999; Value is then that slot's value.
    ''' </summary>
    Private Function SlotValue(ByVal txt As TextBox, ByRef Value As Single) As Boolean
        Dim Slot As Integer
        If Not Integer.TryParse(txt.Text, Slot) OrElse Slot < 0 OrElse Slot > 999 Then Return False
        Value = ReadSlot(Slot)
        Return True
    End Function

    ''' <summary>
    ''' SlotIn moves the track bar; SlotChange picks the file, and a new index loads it.
    ''' </summary>
    Private Sub FollowSlots(ByVal AV As AviStream_API, ByVal Files As ReadOnlyCollection(Of String), ByRef Index As Integer, ByVal tk As TrackBar, ByVal txtIn As TextBox, ByVal txtChange As TextBox)
        Dim v As Single
        If SlotValue(txtIn, v) Then tk.Value = CInt(Math.Max(tk.Minimum, Math.Min(tk.Maximum, v)))
        If SlotValue(txtChange, v) AndAlso Not Files Is Nothing AndAlso Files.Count > 0 Then
            Dim NewIndex As Integer = CInt(Math.Max(0, Math.Min(Files.Count - 1, Math.Round(v))))
            If NewIndex <> Index Then
                Index = NewIndex
                LoadStream(AV, Files, Index, tk)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The slot's value rounded and clamped to 0..255; with no slot, 128, the neutral tint.
    ''' </summary>
    Private Function SlotTint(ByVal txt As TextBox) As Integer
        Dim v As Single
        If Not SlotValue(txt, v) Then Return 128
        Return CInt(Math.Max(0, Math.Min(255, Math.Round(v))))
    End Function

    ' -----------------------------------------------------------------------------------------------
    '   Video mode
    ' -----------------------------------------------------------------------------------------------
    Private Sub pic_Video_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles pic_Video.DoubleClick
        If VideoMode = VideoModes.Normal Then SetVideoMode(VideoModes.Large) Else SetVideoMode(VideoModes.Normal)
    End Sub

    ''' <summary>
    ''' Stores the bounds of the mode that is left, then gives the form the new mode's look and
    ''' bounds. Bounds still zero: Normal takes the current ones, Large those of the form's screen.
    ''' </summary>
    Private Sub SetVideoMode(ByVal NewMode As VideoModes)
        If VideoMode = VideoModes.Normal Then
            NormalLocation = Location : NormalSize = Size
        Else
            LargeLocation = Location : LargeSize = Size
        End If
        VideoMode = NewMode
        ApplyVideoModeLook()
        If VideoMode = VideoModes.Normal Then
            If NormalSize.IsEmpty Then NormalLocation = Location : NormalSize = Size
            Bounds = New Rectangle(NormalLocation, NormalSize)
        Else
            If LargeSize.IsEmpty Then
                Dim R As Rectangle = Screen.FromControl(Me).Bounds
                LargeLocation = R.Location : LargeSize = R.Size
            End If
            Bounds = New Rectangle(LargeLocation, LargeSize)
        End If
    End Sub

    ''' <summary>
    ''' Large: no border, the picture fills the form and the cursor over it is blank.
    ''' </summary>
    Private Sub ApplyVideoModeLook()
        If VideoMode = VideoModes.Large Then
            FormBorderStyle = FormBorderStyle.None
            pnl_Controls.Visible = False
            If BlankCursor Is Nothing Then BlankCursor = New Cursor(New IO.MemoryStream(My.Resources.BlankCursor))
            pic_Video.Cursor = BlankCursor
        Else
            FormBorderStyle = FormBorderStyle.Sizable
            pnl_Controls.Visible = True
            pic_Video.Cursor = Cursors.Default
        End If
    End Sub
End Class
