' Stand-in for the Eagle-Bear menu system (DeviceSelector.exe): it only records that it was started,
' appending its own folder and its arguments to DeviceSelector.log in its current folder, and ends.
Module DeviceSelector
    Sub Main(args As String())
        Dim OwnFolder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Reflection.Assembly.GetEntryAssembly().Location))
        IO.File.AppendAllText("DeviceSelector.log", OwnFolder & " " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
