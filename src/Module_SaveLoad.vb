''' <summary>
''' Saves the main form's bounds, video layout values and the two input/output control groups to a
''' "Name=Value" text file beside the executable, and reads them back. Save_INI writes section
''' headers and lines padded by TabString. Load_INI splits each line at its first "=" with
''' ExtractParamName and assigns the value by name, so header lines and unknown names are ignored.
''' After loading, LimitFormPosition clamps the form to the combined working area of all screens.
''' The module also builds the window title and converts path separators for non-Windows platforms.
''' </summary>
Module Module_SaveLoad
    Friend EventsAreEnabled As Boolean

#Region " Utils - AppTitleAndVersion - CanUseWindowsDlls"
    Friend Function AppTitleAndVersion(Optional ByVal Title As String = "") As String
        If Title = "" Then Title = Replace(My.Application.Info.AssemblyName, "_", " ")
        Dim s() As String = Split(My.Application.Info.Version.ToString, ".")
        Return (Title & " - V" & s(0) & "." & s(1))
    End Function

    Friend Function CanUseWindowsDlls() As Boolean
        ' Only the Windows-family platform IDs return True; Unix, MacOSX and any other value
        ' return False.
        Select Case System.Environment.OSVersion.Platform
            Case PlatformID.Win32S, PlatformID.Win32Windows, PlatformID.Win32NT, PlatformID.WinCE
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' On Windows, forward slashes become backslashes. Elsewhere, a name containing ":" is treated
    ''' as a drive path and replaced by DefaultName before backslashes become slashes, so
    ''' "C:\a\b.txt" yields DefaultName.
    ''' </summary>
    Friend Function PlatformAdjustedFileName(ByVal FileName As String, Optional ByVal DefaultName As String = "") As String
        If CanUseWindowsDlls() Then
            FileName = Replace(FileName, "/", "\")
            Return FileName
        Else
            If FileName.Contains(":") Then FileName = DefaultName
            FileName = Replace(FileName, "\", "/")
            Return FileName
        End If
    End Function

    Friend Sub LimitFormPosition(ByVal f As Form)
        ' Maximized and minimized forms are left alone because the window state controls their
        ' bounds.
        If f.WindowState <> FormWindowState.Normal Then Exit Sub
        GetMaxScreenBounds()
        EnsureFormVisible(f)
    End Sub

    ''' <summary>
    ''' Union of all screens' working areas, kept at module level between calls. GetMaxScreenBounds
    ''' must fill it before EnsureFormVisible reads it.
    ''' </summary>
    Private SB As Rectangle
    Private Sub GetMaxScreenBounds()
        For Each sc As Screen In Screen.AllScreens
            SB = Rectangle.Union(SB, sc.WorkingArea)
        Next
    End Sub

    ''' <summary>
    ''' Size is clamped first so that the position limits use the final width. With SB =
    ''' (0,0,1920,1040), Left 1900 becomes 1870, and Left -500 with Width 400 becomes max(-500,
    ''' 100-400) = -300, which leaves 100 pixels showing.
    ''' </summary>
    Private Sub EnsureFormVisible(ByVal frm As Form)
        With frm
            .Width = Math.Min(.Width, SB.Width)
            .Height = Math.Min(.Height, SB.Height)

            ' Rectangle must be on screen
            .Width = Math.Max(.Width, 32)
            .Height = Math.Max(.Height, 24)

            ' Left-Top must be visible
            .Left = Math.Min(.Left, SB.Right - 50)
            .Top = Math.Min(.Top, SB.Bottom - 100)

            .Left = Math.Max(.Left, SB.Left + 100 - .Width)
            ' The top edge may sit at most 10 pixels above the screen area, which keeps the title
            ' bar reachable.
            .Top = Math.Max(.Top, SB.Top - 10)
        End With
    End Sub

    ''' <summary>
    ''' RestoreBounds gives the normal-state rectangle of a maximized or minimized form, so the
    ''' saved size is the one the form restores to.
    ''' </summary>
    Friend Function GetFormRectangle(ByVal frm As Form) As Rectangle
        Dim FormBounds As Rectangle
        If frm.WindowState = FormWindowState.Normal Then
            FormBounds = frm.Bounds
        Else
            FormBounds = frm.RestoreBounds
        End If
        Return FormBounds
    End Function
#End Region

#Region " Save and load INI"
#Region " Text from Value"
    ''' <summary>
    ''' The name is padded so that values line up: "VideoMode" (9 characters) gets "=" plus 13
    ''' spaces. Names of 22 or more characters get no padding. The default NaN returns the bare name
    ''' without "=".
    ''' </summary>
    Private Function TabString(ByVal Name As String, Optional ByVal Value As Double = Double.NaN, Optional ByVal fmt As String = "") As String
        Dim t As Integer = Math.Max(0, 22 - Name.Length)

        If Double.IsNaN(Value) Then Return Name

        Return Name & "=" & StrDup(t, " ") & Value.ToString(fmt)
    End Function
    ''' <summary>
    ''' Writes "True" or "False", which Load_INI compares against "True".
    ''' </summary>
    Private Function TabString(ByVal Name As String, ByVal Value As Boolean) As String
        Dim t As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(t, " ") & Value.ToString
    End Function
    Private Function TabString(ByVal Name As String, ByVal Value As String) As String
        Dim t As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(t, " ") & Value
    End Function

#End Region

#Region " Value from Text"
    ''' <summary>
    ''' Val accepts only "." as the decimal separator, so "3,5" is changed to "3.5" first.
    ''' </summary>
    Private Function Val_Single(ByVal l As String) As Single
        Return CSng(Val(l.Replace(",", ".")))
    End Function
    Private Function Val_Double(ByVal l As String) As Double
        Return Val(l.Replace(",", "."))
    End Function
    ''' <summary>
    ''' No comma replacement here: Val stops at the comma, so "3,5" gives 3.
    ''' </summary>
    Private Function Val_Int(ByVal l As String) As Integer
        Return CInt(Val(l))
    End Function

#End Region

#Region " Load and Save"
    ''' <summary>
    ''' Returns the trimmed text before the first "=" and leaves the trimmed value in s through
    ''' ByRef. "SlotIn1=  abc " gives "SlotIn1" and "abc". A line without "=" becomes a name with an
    ''' empty value.
    ''' </summary>
    Private Function ExtractParamName(ByRef s As String) As String
        Dim i As Integer = InStr(s, "=")
        If i > 0 Then
            ExtractParamName = Trim(Left(s, i - 1))
            s = Trim(Mid(s, i + 1))
        Else
            ExtractParamName = Trim(s)
            s = ""
        End If
    End Function

    Private Function AssemblyName() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    ''' <summary>
    ''' The file "&lt;StartupPath&gt;\&lt;assembly&gt;_INI.txt" is overwritten on each save. Write
    ''' errors are swallowed, so the file may stop partway through.
    ''' </summary>
    Friend Sub Save_INI()
        Dim FileName As String = Application.StartupPath & "\" & AssemblyName() & "_INI.txt"
        Dim w As System.IO.StreamWriter = Nothing
        Try

            ' Prepare
            w = System.IO.File.CreateText(FileName)

            ' Form1
            ' -----
            w.WriteLine(" Program Params")
            w.WriteLine("===========================================")
            ' Uses the restored rectangle, so a maximized form still saves its normal position and
            ' size.
            Dim R As Rectangle = GetFormRectangle(Form1)
            w.WriteLine(TabString("Form1_Top", R.Top))
            w.WriteLine(TabString("Form1_Left", R.Left))
            w.WriteLine(TabString("Form1_Width", R.Width))
            w.WriteLine(TabString("Form1_Height", R.Height))
            w.WriteLine(TabString("VideoMode", Form1.VideoMode))
            w.WriteLine(TabString("NormalLocationX", Form1.NormalLocation.X))
            w.WriteLine(TabString("NormalLocationY", Form1.NormalLocation.Y))
            w.WriteLine(TabString("LargeLocationX", Form1.LargeLocation.X))
            w.WriteLine(TabString("LargeLocationY", Form1.LargeLocation.Y))
            w.WriteLine(TabString("NormalSizeW", Form1.NormalSize.Width))
            w.WriteLine(TabString("NormalSizeH", Form1.NormalSize.Height))
            w.WriteLine(TabString("LargeSizeW", Form1.LargeSize.Width))
            w.WriteLine(TabString("LargeSizeH", Form1.LargeSize.Height))
            w.WriteLine("")

            ' InOut
            w.WriteLine(" InOut")
            w.WriteLine("===========================================")
            w.WriteLine(TabString("Enable1", Form1.chk_Enable1.Checked))
            w.WriteLine(TabString("SlotIn1", Form1.txt_SlotIn1.Text))
            w.WriteLine(TabString("SlotChange1", Form1.txt_SlotChange1.Text))
            w.WriteLine(TabString("SlotRed1", Form1.txt_SlotRed1.Text))
            w.WriteLine(TabString("SlotGreen1", Form1.txt_SlotGreen1.Text))
            w.WriteLine(TabString("SlotBlue1", Form1.txt_SlotBlue1.Text))
            w.WriteLine(TabString("Position1", Form1.tk_Position1.Value.ToString))
            w.WriteLine(TabString("Enable2", Form1.chk_Enable2.Checked))
            w.WriteLine(TabString("SlotIn2", Form1.txt_SlotIn2.Text))
            w.WriteLine(TabString("SlotChange2", Form1.txt_SlotChange2.Text))
            w.WriteLine(TabString("SlotRed2", Form1.txt_SlotRed2.Text))
            w.WriteLine(TabString("SlotGreen2", Form1.txt_SlotGreen2.Text))
            w.WriteLine(TabString("SlotBlue2", Form1.txt_SlotBlue2.Text))
            w.WriteLine(TabString("Position2", Form1.tk_Position2.Value.ToString))
            w.WriteLine("")

            ' Video file
            w.WriteLine(" Video file")
            w.WriteLine("===========================================")
            w.WriteLine(TabString("VideoFileIndex", Form1.VideoFile1_Index.ToString))

        Catch
        End Try
        ' Closes the writer even after a write error. If CreateText failed, w is Nothing and the
        ' resulting exception is swallowed here.
        Try
            w.Close()
        Catch
        End Try
    End Sub

    Friend Sub Load_INI()
        ' A failing statement is skipped and the next one runs. For example, a trackbar value
        ' outside Minimum..Maximum is dropped and the remaining lines still load.
        On Error Resume Next

        Dim FileName As String = Application.StartupPath & "\" & AssemblyName() & "_INI.txt"

        If My.Computer.FileSystem.FileExists(FileName) Then

            Dim s As String
            Dim r As System.IO.StreamReader = System.IO.File.OpenText(FileName)

            Do While r.EndOfStream = False

                s = r.ReadLine

                ' Order of lines does not matter. If a name appears twice, the later line wins.
                Select Case ExtractParamName(s)

                    ' The size and position are applied as read and are clamped only by
                    ' LimitFormPosition at the end.
                    Case "Form1_Top" : Form1.Top = CInt(Val(s))
                    Case "Form1_Left" : Form1.Left = CInt(Val(s))
                    Case "Form1_Width" : Form1.Width = CInt(Val(s))
                    Case "Form1_Height" : Form1.Height = CInt(Val(s))
                    ' The number is cast to the enum without checking that it is a defined member.
                    Case "VideoMode" : Form1.VideoMode = CType(CInt(Val(s)), Form1.VideoModes)
                    Case "NormalLocationX" : Form1.NormalLocation.X = Val_Int(s)
                    Case "NormalLocationY" : Form1.NormalLocation.Y = Val_Int(s)
                    Case "LargeLocationX" : Form1.LargeLocation.X = Val_Int(s)
                    Case "LargeLocationY" : Form1.LargeLocation.Y = Val_Int(s)
                    Case "NormalSizeW" : Form1.NormalSize.Width = Val_Int(s)
                    Case "NormalSizeH" : Form1.NormalSize.Height = Val_Int(s)
                    Case "LargeSizeW" : Form1.LargeSize.Width = Val_Int(s)
                    Case "LargeSizeH" : Form1.LargeSize.Height = Val_Int(s)

                    ' Only the exact text "True" checks the box; any other value unchecks it.
                    Case "Enable1" : Form1.chk_Enable1.Checked = (s = "True")
                    Case "SlotIn1" : Form1.txt_SlotIn1.Text = s
                    Case "SlotChange1" : Form1.txt_SlotChange1.Text = s
                    Case "SlotRed1" : Form1.txt_SlotRed1.Text = s
                    Case "SlotGreen1" : Form1.txt_SlotGreen1.Text = s
                    Case "SlotBlue1" : Form1.txt_SlotBlue1.Text = s
                    Case "Position1" : Form1.tk_Position1.Value = Val_Int(s)

                    Case "Enable2" : Form1.chk_Enable2.Checked = (s = "True")
                    Case "SlotIn2" : Form1.txt_SlotIn2.Text = s
                    Case "SlotChange2" : Form1.txt_SlotChange2.Text = s
                    Case "SlotRed2" : Form1.txt_SlotRed2.Text = s
                    Case "SlotGreen2" : Form1.txt_SlotGreen2.Text = s
                    Case "SlotBlue2" : Form1.txt_SlotBlue2.Text = s
                    Case "Position2" : Form1.tk_Position2.Value = Val_Int(s)

                    Case "VideoFileIndex" : Form1.VideoFile1_Index = Val_Int(s)

                End Select
            Loop
            r.Close()
        End If

        ' Runs even when no file exists, so the form's default bounds are also kept on screen.
        LimitFormPosition(Form1)
    End Sub
#End Region
#End Region

End Module
