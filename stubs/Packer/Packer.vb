' Stand-in for the maker's packing tool: writes a file in the .enc format that Form1.DecodeByteArray
' reads, with Form1's own header, key and block order. Usage: Packer.exe <file> <packed.enc>
' Form1 is a window, so this needs a display, as the program does.
Imports System.IO
Imports System.Reflection
Imports System.Text

Public Module Packer
    Sub Main(args As String())
        File.WriteAllBytes(args(1), Pack(args(0), Path.GetFileName(args(0))))
    End Sub

    ' The CheckFileType header, the name and the size in digits each behind a length byte, the
    ' file's bytes and zero padding to a multiple of 64; each 64-byte block then goes through the
    ' inverse of Form1.Decode: the byte order undone, then Decode_KeyBit, which undoes itself.
    Public Function Pack(FilePath As String, StoredName As String) As Byte()
        Dim Form As New Form1
        Dim Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim New_Pos() As Integer = GetType(Form1).GetField("New_Pos", Flags).GetValue(Form)
        GetType(Form1).GetField("Key", Flags).SetValue(Form, GetType(Form1).GetMethod("Get_Key", Flags).Invoke(Form, Nothing))
        Dim KeyBit As MethodInfo = GetType(Form1).GetMethod("Decode_KeyBit", Flags)

        Dim Content() As Byte = File.ReadAllBytes(FilePath)
        Dim Name() As Byte = Encoding.ASCII.GetBytes(StoredName)
        Dim Size() As Byte = Encoding.ASCII.GetBytes(CStr(Content.Length))
        Dim Plain As New List(Of Byte)(Form.CheckFileType)
        Plain.Add(Name.Length) : Plain.AddRange(Name)
        Plain.Add(Size.Length) : Plain.AddRange(Size)
        Plain.AddRange(Content)
        Do While Plain.Count Mod 64 <> 0
            Plain.Add(0)
        Loop

        Dim Packed(Plain.Count - 1) As Byte
        For Block As Integer = 0 To Plain.Count \ 64 - 1
            Dim Working() As Byte = Plain.GetRange(Block * 64, 64).ToArray()
            For Shift As Integer = 1 To New_Pos(Block Mod 64)
                Dim Reordered(63) As Byte
                For i As Integer = 0 To 63
                    Reordered(New_Pos(i)) = Working(i)
                Next
                Dim KeyBitArgs() As Object = {Reordered}
                KeyBit.Invoke(Form, KeyBitArgs)
                Working = KeyBitArgs(0)
            Next
            Working.CopyTo(Packed, Block * 64)
        Next
        Form.Dispose()
        Return Packed
    End Function
End Module
