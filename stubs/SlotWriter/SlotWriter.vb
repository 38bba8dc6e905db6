' -----------------------------------------------------------------------------------------------
'   Stand-in for the other programs that write slots: "SlotWriter <slot> <value>" writes the
'   value into slot n of the shared slots that FenleMex reads (Module_Slots): the file Slots in
'   the temp folder, 1000 Singles, slot n at byte 4·n, created when missing.
' -----------------------------------------------------------------------------------------------
Imports System.Globalization
Imports System.IO
Imports System.IO.MemoryMappedFiles
Module SlotWriter
    Function Main(ByVal args() As String) As Integer
        Dim Slot As Integer
        Dim Value As Single
        If args.Length <> 2 OrElse Not Integer.TryParse(args(0), Slot) OrElse Slot < 0 OrElse Slot > 999 _
            OrElse Not Single.TryParse(args(1), NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then
            Console.Error.WriteLine("Usage: SlotWriter <slot 0-999> <value>")
            Return 1
        End If
        Dim FileName As String = Path.Combine(Path.GetTempPath(), "Slots")
        Using f As MemoryMappedFile = MemoryMappedFile.CreateFromFile(FileName, FileMode.OpenOrCreate, Nothing, 4000)
            Using v As MemoryMappedViewAccessor = f.CreateViewAccessor(0, 4000)
                v.Write(4 * Slot, Value)
            End Using
        End Using
        Return 0
    End Function
End Module
