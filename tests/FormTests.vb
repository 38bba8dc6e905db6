Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit

Public Class FormTests
    ''' <summary>
    ''' Form1_FormClosing runs Save_INI, so every Close rewrites this file. A later StartForm with
    ''' no lines therefore reads back what was saved.
    ''' </summary>
    Private Shared ReadOnly IniFile As String = Path.Combine(Application.StartupPath, "FenleMex_INI.txt")

    ''' <summary>
    ''' Writes the INI file and starts the program's own Form1, as My.Application does.
    ''' </summary>
    Private Shared Function StartForm(ByVal ParamArray IniLines() As String) As FenleMex.Form1
        ' With no lines the file is left as it is. The tests use this to check what the previous
        ' Close saved.
        If IniLines.Length > 0 Then File.WriteAllLines(IniFile, IniLines)
        ' The default instance is made anew after the previous one was closed and disposed. Show
        ' therefore runs Form1_Load again, with Load_INI and the enabled streams.
        Dim f As FenleMex.Form1 = FenleMex.My.MyProject.Forms.Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Lets the form's timer run until the condition holds or five seconds pass.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The test thread is the UI thread, so tmr_Video ticks, and with it FollowSlots and
        ' PlayStream, only while DoEvents pumps messages here.
        Do Until Condition()
            If sw.ElapsedMilliseconds > 5000 Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' The top-left pixel of the stream's texture as RGB, or -1 with no texture.
    ''' </summary>
    Private Shared Function Pixel(ByVal AV As FenleMex.AviStream_API) As Integer
        If AV.m_Texture Is Nothing Then Return -1
        Dim pitch As Integer
        Dim p As IntPtr = AV.m_Texture.LockRectangle(0, Microsoft.DirectX.Direct3D.LockFlags.None, pitch).InternalData
        AV.m_Texture.UnlockRectangle(0)
        ' The mask keeps the low 24 bits, which in a 32-bit ARGB or XRGB pixel are red, green and
        ' blue. Pure red reads 0xFF0000, blue 0xFF and white 0xFFFFFF.
        Return Marshal.ReadInt32(p) And &HFFFFFF
    End Function

    Private Shared Function FileIndex(ByVal Name As String) As Integer
        FenleMex.ReadVideoFileNames1()
        ' First throws when no name ends in Name, which fails the test.
        Return FenleMex.VideoFileNames1.IndexOf(FenleMex.VideoFileNames1.First(Function(n) n.EndsWith(Name)))
    End Function

    <Fact>
    Public Sub Settings_LoadSkippingABadLine_AndComeBackAfterClosing()
        Dim f As FenleMex.Form1 = StartForm("Form1_Top=  40", "Form1_Left=50", "Form1_Width=700", "Form1_Height=500",
                                            "SlotIn1=7", "Position1=5000", "Position2=250", "NormalLocationX=5", "VideoFileIndex=1")
        Assert.Equal(FenleMex.AppTitleAndVersion(), f.Text)
        ' Left 50 and Top 40 show that the spaces in "Form1_Top=  40" are accepted.
        Assert.Equal(New Rectangle(50, 40, 700, 500), f.Bounds)
        Assert.Equal("7", f.txt_SlotIn1.Text)
        ' Position1=5000 is expected not to be applied, while the lines after it still are.
        Assert.Equal(0, f.tk_Position1.Value)
        Assert.Equal(250, f.tk_Position2.Value)
        Assert.Equal(5, f.NormalLocation.X)
        Assert.Equal(1, f.VideoFile1_Index)
        f.txt_SlotGreen2.Text = "12"
        f.tk_Position1.Value = 600
        f.Close()

        ' No lines are written, so the form starts from the file that the Close above saved.
        f = StartForm()
        Assert.Equal(New Rectangle(50, 40, 700, 500), f.Bounds)
        Assert.Equal("12", f.txt_SlotGreen2.Text)
        Assert.Equal(600, f.tk_Position1.Value)
        Assert.Equal(250, f.tk_Position2.Value)
        ' The index of stream 1 is kept, unlike VideoFile2_Index.
        Assert.Equal(1, f.VideoFile1_Index)
        f.Close()
    End Sub

    <Fact>
    Public Sub FileRules_OnThisPlatform()
        Assert.Equal(".avi", FenleMex.GetExtension("c:\v\Clip.AVI"))
        Assert.Equal("a_b_c_.avi", FenleMex.ValidFilename("a:b?c@.avi"))
        Assert.True(FenleMex.FolderExists("C:\"))
        Assert.False(FenleMex.FolderExists("c"))
        Assert.True(FenleMex.FolderExists(Path.GetTempPath()))
        Assert.False(FenleMex.FolderExists("/no/such/folder"))
        Assert.Equal("c:\1\", FenleMex.GetParentFolder("c:\1\2\"))
        Assert.Equal("", FenleMex.GetParentFolder("c:\"))
        ' Backslashes become slashes; with a second name, only that name is returned.
        Assert.Equal("Media/a.avi", FenleMex.PlatformAdjustedFileName("Media\a.avi"))
        Assert.Equal("d.avi", FenleMex.PlatformAdjustedFileName("c:\v\a.avi", "d.avi"))
    End Sub

    <Fact>
    Public Sub Streams_ShowFramesFollowTheTrackBarAndClose()
        Dim f As FenleMex.Form1 = StartForm("Enable1=True", "Position1=0", "VideoFileIndex=" & FileIndex("a.avi"), "Enable2=True")
        ' LoadStream draws a frame during Form1_Load, so no wait is needed here.
        Assert.Equal(&HFF0000, Pixel(FenleMex.AV1))
        ' Media2 holds only a file that isn't a video.
        Assert.Null(FenleMex.AV2.m_Texture)

        f.tk_Position1.Value = 500
        ' After a track-bar move, the frame is redrawn only on a timer tick, through PlayStream.
        Assert.True(WaitFor(Function() Pixel(FenleMex.AV1) = &HFF))

        f.chk_Enable1.Checked = False
        ' EnableStream releases the texture at once through ReleaseStream.
        Assert.Null(FenleMex.AV1.m_Texture)
        f.Close()

        ' cut.avi is a.avi cut short inside its last frame, so only that frame can't be read.
        f = StartForm("Enable1=True", "Position1=1000", "VideoFileIndex=" & FileIndex("cut.avi"))
        ' Position 1000 is expected to reach the unreadable last frame, so LoadStream leaves no
        ' texture. Moving to 500 still gives a frame.
        Assert.Null(FenleMex.AV1.m_Texture)
        f.tk_Position1.Value = 500
        Assert.True(WaitFor(Function() Pixel(FenleMex.AV1) = &HFF))
        f.Close()
    End Sub

    <Fact>
    Public Sub Slots_DrivePositionTintAndFile_OthersLeftAlone()
        Dim a As Integer = FileIndex("a.avi")
        ' Slot 900 gives the position 750, slot 901 the file index and slot 902 the red tint.
        Global.SlotWriter.SlotWriter.Main({"900", "750"})
        Global.SlotWriter.SlotWriter.Main({"901", a.ToString})
        Global.SlotWriter.SlotWriter.Main({"902", "300.4"})
        ' "abc" does not parse and 1000 is above 999, so SlotTint gives 128 for green and blue.
        ' 300.4 rounds to 300 and is clamped to 255 for red.
        Dim f As FenleMex.Form1 = StartForm("Enable1=True", "Position1=0", "VideoFileIndex=" & a,
            "SlotIn1=900", "SlotChange1=901", "SlotRed1=902", "SlotGreen1=abc", "SlotBlue1=1000")
        Assert.True(WaitFor(Function() f.tk_Position1.Value = 750 AndAlso Pixel(FenleMex.AV1) = &HFFFFFF))
        Assert.Equal(255, FenleMex.DX.Red1)
        Assert.Equal(128, FenleMex.DX.Green1)
        Assert.Equal(128, FenleMex.DX.Blue1)

        ' On the next tick the slot gives a new index, so FollowSlots loads b.avi.
        Global.SlotWriter.SlotWriter.Main({"901", FileIndex("b.avi").ToString})
        Assert.True(WaitFor(Function() Pixel(FenleMex.AV1) = &HFFFF00))
        Assert.Equal(FileIndex("b.avi"), f.VideoFile1_Index)

        ' "x" is no slot, so FollowSlots leaves the track bar alone. WaitFor is expected to time
        ' out after five seconds.
        f.txt_SlotIn1.Text = "x"
        f.tk_Position1.Value = 100
        Assert.False(WaitFor(Function() f.tk_Position1.Value <> 100))
        f.Close()
    End Sub

    <Fact>
    Public Sub VideoMode_DoubleClickTogglesLargeAndBack_AndIsKept()
        ' OnDoubleClick is protected; invoking it raises DoubleClick, so pic_Video_DoubleClick
        ' runs without a mouse.
        Dim DoubleClick As Reflection.MethodInfo = GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim f As FenleMex.Form1 = StartForm("Form1_Top=50", "Form1_Left=60", "Form1_Width=600", "Form1_Height=400", "VideoMode=0")
        Dim Normal As Rectangle = f.Bounds

        DoubleClick.Invoke(f.pic_Video, {EventArgs.Empty})
        Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
        Assert.False(f.pnl_Controls.Visible)
        Assert.NotEqual(Cursors.Default, f.pic_Video.Cursor)
        ' No large bounds were stored, so SetVideoMode takes the bounds of the form's screen.
        Assert.Equal(Screen.FromControl(f).Bounds, f.Bounds)
        f.Close()

        f = StartForm()
        Assert.Equal(FenleMex.Form1.VideoModes.Large, f.VideoMode)
        Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
        DoubleClick.Invoke(f.pic_Video, {EventArgs.Empty})
        ' The Normal bounds were stored when the mode was left, then saved and loaded again.
        Assert.Equal(Normal, f.Bounds)
        Assert.True(f.pnl_Controls.Visible)
        Assert.Equal(Cursors.Default, f.pic_Video.Cursor)
        f.Close()
    End Sub
End Class
