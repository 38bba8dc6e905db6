' Lists the .avi and .wmv files in the Media and Media2 folders beside the executable, and
' provides helpers for file names and paths. Each list is replaced only when listing succeeds. If
' a list was never filled, it stays Nothing.
Imports System.Collections.ObjectModel
Imports System.IO
Module Module_UtilsFiles
    Friend VideoFileNames1 As ReadOnlyCollection(Of String)
    Friend VideoFileNames2 As ReadOnlyCollection(Of String)

    Friend Sub ReadVideoFileNames1()
        Try
            Dim FileTypes() As String = New String() {"*.avi", "*.wmv"}
            Dim Folder As String = Application.StartupPath & "\Media\"
            ' Only the top level of the folder is searched. A missing folder throws, and the catch
            ' keeps the previous collection.
            VideoFileNames1 = My.Computer.FileSystem.GetFiles(Folder, FileIO.SearchOption.SearchTopLevelOnly, FileTypes)
        Catch
        End Try
    End Sub
    Friend Sub ReadVideoFileNames2()
        Try
            Dim FileTypes() As String = New String() {"*.avi", "*.wmv"}
            Dim Folder As String = Application.StartupPath & "\Media2\"
            VideoFileNames2 = My.Computer.FileSystem.GetFiles(Folder, FileIO.SearchOption.SearchTopLevelOnly, FileTypes)
        Catch
        End Try
    End Sub

    Public Function GetExtension(ByVal str As String) As String
        On Error Resume Next
        ' Returns the extension with its dot in lowercase: ".AVI" gives ".avi", and a name without
        ' an extension gives "".
        Return LCase(Path.GetExtension(str))
    End Function

    Public Function RemoveExtension(ByVal str As String) As String
        On Error Resume Next  ' If you are passing in weird stuff, drop errors
        ' "C:\m\a.avi" gives "C:\m\a". If an error is raised, the function returns Nothing.
        Return Path.Combine(Path.GetDirectoryName(str), Path.GetFileNameWithoutExtension(str))
    End Function

    ''' <summary>
    ''' Each listed character becomes "_": "a/b:c?" gives "a_b_c_".
    ''' </summary>
    Public Function ValidFilename(ByVal s As String) As String
        s = s.Replace("/", "_")
        s = s.Replace("\", "_")
        s = s.Replace(":", "_")
        s = s.Replace("*", "_")
        s = s.Replace("?", "_")
        s = s.Replace("""", "_")
        s = s.Replace("<", "_")
        s = s.Replace(">", "_")
        s = s.Replace("|", "_")
        s = s.Replace("@", "_")
        Return s
    End Function

    Public Function FileExists(ByVal fileName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(fileName)
    End Function

    Public Function FolderExists(ByVal FolderName As String) As Boolean
        If FolderName.Length < 2 Then Return False

        FolderName = LCase(FolderName)

        Select Case FolderName
            ' Roots "a:\" through "k:\" are reported as existing without touching the disk.
            ' Lowercasing first lets "C:\" match.
            Case "a:\", "b:\", "c:\", "d:\", "e:\", "f:\", "g:\", "h:\", "i:\", "j:\", "k:\"
                Return True
            Case Else
                Return My.Computer.FileSystem.DirectoryExists(FolderName)
        End Select
    End Function

    Public Function GetPath(ByVal str As String) As String
        Try
            ' "C:\m\a.avi" gives "C:\m\".
            Return Path.GetDirectoryName(str) & "\"
        Catch
            ' if there is no path passed, return the filename
            Return str
        End Try
    End Function

    Public Function GetParentFolder(ByVal folder As String) As String
        ' Returns "c:\" from "c:\1"
        ' Returns "c:\1\" from "c:\1\2"

        If Right(folder, 1) = "\" Then
            folder = Left(folder, Len(folder) - 1)
        End If

        Dim i As Integer = InStrRev(folder, "\")
        ' A folder with no backslash, or with one only at the first character, gives "". For
        ' example, "c:" gives "".
        If i > 1 Then
            folder = Left(folder, i)
        Else
            folder = ""
        End If
        Return folder
    End Function

End Module
