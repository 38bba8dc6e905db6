Imports System.IO
Imports System.IO.MemoryMappedFiles
Module Module_Slots
    Private SlotsView As MemoryMappedViewAccessor

    ''' <summary>
    ''' Slot n of the shared slots: 1000 Singles in the file Slots of the temp folder, slot n at
    ''' byte 4·n. The file is opened once, created when missing, and mapped from the file so that
    ''' other processes see the same values.
    ''' </summary>
    Friend Function ReadSlot(ByVal Slot As Integer) As Single
        If SlotsView Is Nothing Then
            Dim FileName As String = Path.Combine(Path.GetTempPath(), "Slots")
            SlotsView = MemoryMappedFile.CreateFromFile(FileName, FileMode.OpenOrCreate, Nothing, 4000).CreateViewAccessor(0, 4000)
        End If
        Return SlotsView.ReadSingle(4 * Slot)
    End Function
End Module
