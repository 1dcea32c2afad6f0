Imports System.IO
Imports System.Text
''' <summary>
''' On load, this form saves its brand settings in the registry under DeviceSelector and makes sure
''' its working folders exist under the common application data folder. When the product version
''' changes, it first deletes cached update and program files, then writes a version marker file. If
''' the menu program is already in the working folder, or LocalInstall can copy it there from the
''' install folder, it is launched and this process ends at once. Otherwise the program is
''' downloaded and unpacked by DecodeByteArray, then written out and launched, with each step's
''' result shown in ListBox1. DecodeArray does the unpacking: it undoes a key-driven bit swap and a
''' fixed permutation on each 64-byte block, using New_Pos and the key built by Get_Key.
''' </summary>
Public Class Form1
    Private Const BrandInstallName As String = "Eagle-Bear Configurator"
    Private Const Brand As String = "Galtenix Electric Company"
    Private Const BrandProdFamilyName As String = "Eagle-Bear"
    Private Const BrandProdCodeName As String = "Eagle-Bear Panel Meter"
    Private Const BrandWebSite As String = "www.galtenixelectric.example"
    Private Const BrandWebUpdate As Boolean = True
    Private Const BrandUpdateWebSite As String = "www.galtenixelectric.example\technical-support\technical-support-downloads\Updates\"
    Private Const BrandFullInstall As Boolean = True

    Public CommonPath As String
    Public ProgramPath As String
    Public BrandPath As String
    ''' <summary>
    ''' A permutation of 0 to 63 with two uses: Decode_Reorder reads block positions through it, and
    ''' Decode uses the entry at the block counter as its round count. For example, block counter 0
    ''' gives 35 rounds and counter 49 gives 0 rounds.
    ''' </summary>
    Dim New_Pos() As Integer = {35, 11, 23, 4, 56, 43, 51, 8, 54, 1, 25, 36, 45, 12, 31, 27, 7, 42, 2, 63, 47, 19, 6, 14, 21, 53, 58, 33, 28, 40, 38, 16, 18, 30, 61, 34, 3, 22, 48, 52, 37, 17, 13, 29, 15, 24, 46, 9, 32, 0, 49, 50, 59, 26, 44, 57, 5, 39, 60, 41, 62, 10, 55, 20}
    ''' <summary>
    ''' The decoded data must begin with exactly these bytes, and their count (20) also fixes where
    ''' the header fields that follow begin.
    ''' </summary>
    Public CheckFileType() As Byte = {49, 56, 100, 126, 124, 64, 54, 55, 100, 105, 38, 116, 70, 98, 101, 114, 36, 107, 116, 45}
    ''' <summary>
    ''' Filled by DecodeArray before any block is decoded, then read by index 0 to 63 in
    ''' Decode_KeyBit.
    ''' </summary>
    Private Key() As Byte

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CommonPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ProgramPath = Application.StartupPath

        BrandPath = CommonPath & "\" & Brand

        ' These are rewritten on every start so that other code reading the DeviceSelector
        ' settings, such as Remove reading WorkingPath, sees the current paths.
        SaveSetting("DeviceSelector", "Brand", "BrandInstallName", BrandInstallName)
        SaveSetting("DeviceSelector", "Brand", "Name", Brand)
        SaveSetting("DeviceSelector", "Brand", "ProdFamilyName", BrandProdFamilyName)
        SaveSetting("DeviceSelector", "Brand", "ProdCodeName", BrandProdCodeName)
        SaveSetting("DeviceSelector", "Brand", "Website", BrandWebSite)
        SaveSetting("DeviceSelector", "Brand", "WebUpdate", BrandWebUpdate)
        SaveSetting("DeviceSelector", "Brand", "UpdateWebSite", BrandUpdateWebSite)
        SaveSetting("DeviceSelector", "Brand", "FullInstall", BrandFullInstall)
        SaveSetting("DeviceSelector", "Brand", "WorkingPath", BrandPath)
        SaveSetting("DeviceSelector", "Brand", "InstallPath", ProgramPath)


        ' Dir returns an empty string when the folder is missing, so each folder level is created
        ' parent first.
        Dim MyFolder As String = Dir(BrandPath, vbDirectory)
        If MyFolder = "" Then
            MkDir(BrandPath)
        End If
        MyFolder = Dir(BrandPath & "\Eagle-Bear", vbDirectory)
        If MyFolder = "" Then
            MkDir(BrandPath & "\Eagle-Bear")
        End If
        System.IO.Directory.SetCurrentDirectory(BrandPath & "\Eagle-Bear")
        MyFolder = Dir(BrandPath & "\Eagle-Bear\Updates", vbDirectory)
        If MyFolder = "" Then
            MkDir(BrandPath & "\Eagle-Bear\Updates")
        End If
        Dim ProductVersion As String = Application.ProductVersion
        ' The marker file name carries the version, so a version that has not run here before
        ' finds no marker and clears the cached files first. The *.ver sweep below also deletes
        ' the previous marker.
        If Dir(BrandPath & "\Eagle-Bear\ProdVer_" & ProductVersion & ".Ver", FileAttribute.Normal) = "" Then
            MyFolder = Dir(BrandPath & "\Eagle-Bear\Updates\*.enc", FileAttribute.Normal)
            ' Calling Dir$() with no argument continues the last pattern, and names starting with
            ' a dot are skipped.
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\Updates\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            MyFolder = Dir(BrandPath & "\Eagle-Bear\Updates\*.txt", FileAttribute.Normal)
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\Updates\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            MyFolder = Dir(BrandPath & "\Eagle-Bear\Updates\*.dat", FileAttribute.Normal)
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\Updates\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            ' This sweep also deletes DeviceSelector.exe, so after a version change the menu
            ' program has to come from LocalInstall or a fresh download.
            MyFolder = Dir(BrandPath & "\Eagle-Bear\*.exe", FileAttribute.Normal)
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            MyFolder = Dir(BrandPath & "\Eagle-Bear\*.txt", FileAttribute.Normal)
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            MyFolder = Dir(BrandPath & "\Eagle-Bear\*.ver", FileAttribute.Normal)
            Do While MyFolder <> ""
                If Mid(MyFolder, 1, 1) <> "." Then
                    Kill(BrandPath & "\Eagle-Bear\" & MyFolder)
                End If
                MyFolder = Dir$()
            Loop
            ' The marker is written only after every sweep, so a start that stops partway through
            ' repeats the cleanup next time.
            My.Computer.FileSystem.WriteAllText(BrandPath & "\Eagle-Bear\ProdVer_" & ProductVersion & ".Ver", ProductVersion, False)
        End If
        ' If the menu program is already present, it is started and End stops this process before
        ' the form is ever shown.
        MyFolder = Dir(BrandPath & "\Eagle-Bear\DeviceSelector.exe", FileAttribute.Normal)
        If MyFolder <> "" Then
            Shell(BrandPath & "\Eagle-Bear\DeviceSelector.exe", AppWinStyle.NormalFocus)
            End
        End If

        ' The same check is repeated because LocalInstall may have just copied the program into
        ' place.
        LocalInstall()
        MyFolder = Dir(BrandPath & "\Eagle-Bear\DeviceSelector.exe", FileAttribute.Normal)
        If MyFolder <> "" Then
            Shell(BrandPath & "\Eagle-Bear\DeviceSelector.exe", AppWinStyle.NormalFocus)
            End
        End If

        Text = BrandInstallName
        If Dir(ProgramPath & "\Brand.ico", FileAttribute.Directory) <> "" Then Icon = New System.Drawing.Icon(ProgramPath & "\Brand.Ico")
        ' The form is shown from inside Load so the progress lines are visible, and
        ' Application.DoEvents repaints it between the blocking steps below.
        Show()
        Me.Select()
        Me.Focus()

        ' Each step adds a dotted label, and its result is then appended to that last list item as
        ' "Done" or "Failed".
        ListBox1.Items.Add(Mid("Downloading Eagle-Bear Configurator Menu System..............", 1, 49))
        Application.DoEvents()
        Dim dlFile As New System.Net.WebClient
        Dim ByteBuf() As Byte
        Try
            ' The download is synchronous on the UI thread. Any exception shows the failure text
            ' and reveals Button1, which is the only way to close the program from here.
            ByteBuf = dlFile.DownloadData(BrandUpdateWebSite & "DeviceSelector.enc")
        Catch ex As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) += "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Eagle-Bear Configurator has been unable to download the required")
            ListBox1.Items.Add(" nessasary files")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall settings and internet connection")
            Button1.Visible = True
            Exit Sub
        End Try
        ListBox1.Items(ListBox1.Items.Count - 1) += "Done"
        ListBox1.Items.Add("Menu System Integrity Check......................")
        Application.DoEvents()

        ' On success, DecodeByteArray replaces ByteBuf with the unpacked payload and returns the
        ' embedded name. On failure, ByteBuf still holds the raw download, which is saved as HTML
        ' and opened so whatever came back can be seen. DecodeByteArray also shows its own message
        ' box first.
        If DecodeByteArray(ByteBuf) <> "DeviceSelector.exe" Then
            My.Computer.FileSystem.WriteAllBytes(BrandPath & "\Eagle-Bear\DeviceSelector.html", ByteBuf, False)
            Process.Start(BrandPath & "\Eagle-Bear\DeviceSelector.html", 1)
            Me.Focus()
            ListBox1.Items(ListBox1.Items.Count - 1) += "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("The downloaded files have been corrupted, or replaced, usually")
            ListBox1.Items.Add(" with a warning message by a firewall")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Exit Sub
        End If
        ListBox1.Items(ListBox1.Items.Count - 1) += "Done"
        ListBox1.Items.Add("Preparing Menu System Files......................")
        Application.DoEvents()

        Try
            ' The payload is written with append set to False, so it overwrites any existing file.
            My.Computer.FileSystem.WriteAllBytes(BrandPath & "\Eagle-Bear\DeviceSelector.exe", ByteBuf, False)
        Catch ex As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) += "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Eagle-Bear Configurator has been unable to prepare the menu")
            ListBox1.Items.Add(" system files")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Exit Sub
        End Try
        ListBox1.Items(ListBox1.Items.Count - 1) += "Done"

        ' This setting is written before the launch, so it is already in place when the menu
        ' program starts.
        SaveSetting("DeviceSelector", "Program", "Update", "Disabled")

        ListBox1.Items.Add("Running Menu System..............................")
        Application.DoEvents()

        Try
            ' On success, control falls through to End, which closes this launcher.
            Shell(BrandPath & "\Eagle-Bear\DeviceSelector.exe", AppWinStyle.NormalFocus)
        Catch ex As Exception
            ListBox1.Items(ListBox1.Items.Count - 1) += "Failed"
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Eagle-Bear Configurator has been unable to run the menu")
            ListBox1.Items.Add(" system")
            ListBox1.Items.Add("")
            ListBox1.Items.Add("Please check your firewall and security settings")
            Button1.Visible = True
            Exit Sub
        End Try
        End
    End Sub

    ''' <summary>
    ''' Runs only when Programs\DeviceSelector.exe exists under the install folder. It copies every
    ''' file whose name does not start with a dot from Programs and Programs\Updates into the
    ''' matching working folders. A failed copy is ignored so that the remaining files are still
    ''' copied.
    ''' </summary>
    Sub LocalInstall()
        ' Names are stored from index 1. The array is reused for the second folder, and resetting
        ' FileCount keeps the old entries from being read.
        Dim FileList(1000) As String
        Dim i, FileCount As Short
        Dim FileName As String

        If Dir(ProgramPath & "\Programs\DeviceSelector.exe", FileAttribute.Normal) <> "" Then
            FileName = Dir(ProgramPath & "\Programs\*.*", FileAttribute.Normal)
            FileCount = 0
            Do While FileName <> ""
                ' Names are collected in one pass and copied in a second pass, so the Dir
                ' enumeration finishes before any copying starts.
                If Mid$(FileName, 1, 1) <> "." Then
                    FileCount += 1
                    FileList(FileCount) = FileName
                End If
                FileName = Dir$()
            Loop
            For i = 1 To FileCount
                Try
                    FileCopy(ProgramPath & "\Programs\" & FileList(i), BrandPath & "\Eagle-Bear\" & FileList(i))
                Catch ex As Exception

                End Try
            Next
            FileName = Dir(ProgramPath & "\Programs\Updates\*.*", FileAttribute.Normal)
            FileCount = 0
            Do While FileName <> ""
                If Mid$(FileName, 1, 1) <> "." Then
                    FileCount += 1
                    FileList(FileCount) = FileName
                End If
                FileName = Dir$()
            Loop
            For i = 1 To FileCount
                Try
                    FileCopy(ProgramPath & "\Programs\Updates\" & FileList(i), BrandPath & "\Eagle-Bear\Updates\" & FileList(i))
                Catch ex As Exception

                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' Reverses the install. It reads WorkingPath back from the settings (falling back to the
    ''' common application data folder), deletes files by extension in Updates and then in the
    ''' product folder, and tries to remove each folder only when Dir finds nothing in it. It then
    ''' deletes all DeviceSelector settings. Each sweep has its own Try, so an error stops only that
    ''' sweep.
    ''' </summary>
    Sub Remove()

        Dim CommonPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim WorkingPath As String = GetSetting("DeviceSelector", "Brand", "WorkingPath", CommonPath)

        If Dir(WorkingPath, FileAttribute.Directory) <> "" Then
            Dim BrandFolder As String = Dir(WorkingPath & "\Eagle-Bear", FileAttribute.Directory)
            If BrandFolder <> "" Then
                Dim AppFolder As String = Dir(WorkingPath & "\Eagle-Bear\Updates", FileAttribute.Directory)
                If AppFolder <> "" Then
                    Dim FileName As String
                    Try
                        FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.enc", FileAttribute.Normal)
                        ' Dir is restarted with the pattern after each Kill instead of being
                        ' continued. The loop ends when no match is left, and a failed Kill leaves
                        ' through the Catch.
                        Do While FileName <> ""
                            Kill(WorkingPath & "\Eagle-Bear\Updates\" & FileName)
                            FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.enc", FileAttribute.Normal)
                        Loop
                    Catch ex As Exception

                    End Try
                    Try
                        FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.txt", FileAttribute.Normal)
                        Do While FileName <> ""
                            Kill(WorkingPath & "\Eagle-Bear\Updates\" & FileName)
                            FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.txt", FileAttribute.Normal)
                        Loop
                    Catch ex As Exception

                    End Try
                    Try
                        FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.dat", FileAttribute.Normal)
                        Do While FileName <> ""
                            Kill(WorkingPath & "\Eagle-Bear\Updates\" & FileName)
                            FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.dat", FileAttribute.Normal)
                        Loop
                    Catch ex As Exception

                    End Try
                    Try
                        FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.con", FileAttribute.Normal)
                        Do While FileName <> ""
                            Kill(WorkingPath & "\Eagle-Bear\Updates\" & FileName)
                            FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.con", FileAttribute.Normal)
                        Loop
                    Catch ex As Exception

                    End Try
                    Try
                        FileName = Dir(WorkingPath & "\Eagle-Bear\Updates\*.*", FileAttribute.Directory)
                        If FileName = "" Then
                            ' AppFolder still holds the folder name Dir returned above, so this
                            ' path rebuilds the Updates folder.
                            RmDir(WorkingPath & "\Eagle-Bear\" & AppFolder)
                        End If
                    Catch ex As Exception

                    End Try
                End If
                Try
                    ' From here on, AppFolder is reused to hold file names.
                    AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.exe", FileAttribute.Normal)
                    Do While AppFolder <> ""
                        Kill(WorkingPath & "\Eagle-Bear\" & AppFolder)
                        AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.exe", FileAttribute.Normal)
                    Loop
                Catch ex As Exception

                End Try
                Try
                    AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.txt", FileAttribute.Normal)
                    Do While AppFolder <> ""
                        Kill(WorkingPath & "\Eagle-Bear\" & AppFolder)
                        AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.txt", FileAttribute.Normal)
                    Loop
                Catch ex As Exception

                End Try
                Try
                    AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.con", FileAttribute.Normal)
                    Do While AppFolder <> ""
                        Kill(WorkingPath & "\Eagle-Bear\" & AppFolder)
                        AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.con", FileAttribute.Normal)
                    Loop
                Catch ex As Exception

                End Try
                Try
                    AppFolder = Dir(WorkingPath & "\Eagle-Bear\*.*", FileAttribute.Directory)
                    If AppFolder = "" Then
                        ' BrandFolder holds the product folder name that Dir returned earlier.
                        RmDir(WorkingPath & "\" & BrandFolder)
                    End If
                Catch ex As Exception

                End Try
            End If
            Try
                BrandFolder = Dir(WorkingPath & "\*.*", FileAttribute.Directory)
                If BrandFolder = "" Then
                    RmDir(WorkingPath)
                End If
            Catch ex As Exception

            End Try
        End If

        ' This runs whether or not the working folder was found, and it removes both the Brand and
        ' Program sections.
        DeleteSetting("DeviceSelector")

    End Sub

    ''' <summary>
    ''' Button1 is made visible only after a failed step, and it ends the program.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        End
    End Sub


    ''' <summary>
    ''' On success, this replaces the ByRef EncodedFile with the payload and returns the embedded
    ''' file name. Any failure shows a message box and returns an empty string, leaving the caller's
    ''' array unchanged. Input must be at least 50 bytes long and a multiple of 64, so 1024 bytes is
    ''' accepted while 1000 (1000 mod 64 = 40) is rejected.
    ''' </summary>
    Function DecodeByteArray(ByRef EncodedFile() As Byte) As String
        Dim WorkingArray() As Byte

        Dim CheckArray() As Byte = Nothing
        Dim HeaderLocation As Long
        Dim FileName As String
        Dim FileSize As String

        Dim UnencodedFileByte() As Byte

        If EncodedFile.Length < 50 Then
            MsgBox("File not long enough to be valid", MsgBoxStyle.Exclamation, "Error")
            DecodeByteArray = ""
            Exit Function
        End If
        If EncodedFile.Length Mod 64 <> 0 Then
            MsgBox("File not a valid encoded file", MsgBoxStyle.Exclamation, "Error")
            DecodeByteArray = ""
            Exit Function
        End If
        WorkingArray = DecodeArray(EncodedFile)

        ' The first 20 decoded bytes must match CheckFileType.
        ReDim CheckArray(CheckFileType.Length - 1)
        Array.Copy(WorkingArray, CheckArray, CheckFileType.Length)
        If ArrayCompare(CheckArray, CheckFileType) = False Then
            MsgBox("File not a valid encoded file", MsgBoxStyle.Exclamation, "Error")
            DecodeByteArray = ""
            Exit Function
        End If
        Try
            ' The header after the signature holds a length byte L followed by L ASCII name bytes,
            ' then a length byte M followed by M ASCII digits giving the payload size. For the
            ' name DeviceSelector.exe, L is 18 and the name occupies 21 to 38. The size length
            ' sits at 20+18+1=39, so a size of "4096" (M=4) fills 40 to 43.
            ReDim CheckArray(WorkingArray(CheckFileType.Length) - 1)
            ' ConstrainedCopy throws when a range runs past the end, and the Catch below reports
            ' that as an invalid file.
            Array.ConstrainedCopy(WorkingArray, CheckFileType.Length + 1, CheckArray, 0, WorkingArray(CheckFileType.Length))
            FileName = Encoding.ASCII.GetString(CheckArray)
            HeaderLocation = CheckFileType.Length + CheckArray.Length + 1
            ReDim CheckArray(WorkingArray(HeaderLocation) - 1)
            Array.ConstrainedCopy(WorkingArray, HeaderLocation + 1, CheckArray, 0, WorkingArray(HeaderLocation))
            FileSize = Encoding.ASCII.GetString(CheckArray)
            ' Continuing the example, the payload starts at 39+4+1=44. Any padding after the
            ' payload is ignored.
            HeaderLocation = HeaderLocation + CheckArray.Length + 1
            ' Val parses the ASCII digits into the payload length.
            ReDim UnencodedFileByte(Val(FileSize) - 1)

            Array.ConstrainedCopy(WorkingArray, HeaderLocation, UnencodedFileByte, 0, Val(FileSize))
        Catch ex As Exception
            MsgBox("File not a valid encoded file", MsgBoxStyle.Exclamation, "Error")
            DecodeByteArray = ""
            Exit Function
        End Try
        EncodedFile = UnencodedFileByte
        DecodeByteArray = FileName
    End Function

    ''' <summary>
    ''' Loads the key and then decodes in 64-byte blocks. The output is always a whole number of
    ''' blocks.
    ''' </summary>
    Private Function DecodeArray(ByVal ArrayToDecode() As Byte) As Byte()
        Dim WorkingArray() As Byte = Nothing
        Dim CurrentWorkingArray(63) As Byte
        Dim i, ArrayPosByte, DecodeCounter, FileLen As Long

        ' The key must be set here, because Decode_KeyBit reads it for every round.
        Key = Get_Key()

        DecodeCounter = 0 'defines which step the array is at in the encoding process
        FileLen = ArrayToDecode.Length - 1


        For ArrayPosByte = 0 To FileLen Step 64
            For i = 0 To 63
                If ArrayPosByte + i < ArrayToDecode.Length Then
                    CurrentWorkingArray(i) = ArrayToDecode(ArrayPosByte + i)
                Else
                    CurrentWorkingArray(i) = 0
                End If
            Next
            Decode(CurrentWorkingArray, CByte(DecodeCounter))
            ' The output grows by one block per pass to ArrayPosByte+64 bytes before that block is
            ' copied in.
            ReDim Preserve WorkingArray(ArrayPosByte + 63)
            CurrentWorkingArray.CopyTo(WorkingArray, ArrayPosByte)
            ' The counter cycles from 0 to 63, so the 65th block uses counter 0 again.
            If DecodeCounter = 63 Then
                DecodeCounter = 0
            Else
                DecodeCounter += 1
            End If
        Next
        Return WorkingArray
    End Function

    ''' <summary>
    ''' Runs New_Pos(Counter) rounds, each doing the key-bit swap and then the reorder. For counter
    ''' 49, New_Pos gives 0 and the block is left unchanged.
    ''' </summary>
    Private Sub Decode(ByRef WorkingArray() As Byte, ByVal Counter As Byte)
        Dim i, ToShift As Byte
        ToShift = New_Pos(Counter)

        For i = 1 To ToShift
            Decode_KeyBit(WorkingArray)
            Decode_Reorder(WorkingArray)
        Next
    End Sub

    ''' <summary>
    ''' Output position i takes the input byte at New_Pos(i), so temp(0) gets input(35) and temp(1)
    ''' gets input(11). Because New_Pos is a permutation, no byte is lost or duplicated. Assigning
    ''' temp replaces the caller's array through ByRef.
    ''' </summary>
    Private Sub Decode_Reorder(ByRef WorkingArray() As Byte)
        Dim temp(63) As Byte, i As Byte

        For i = 0 To 63
            temp(i) = WorkingArray(New_Pos(i))
        Next
        WorkingArray = temp
    End Sub

    ''' <summary>
    ''' Works on byte pairs (0,1), (2,3) and so on up to (62,63). The two passes swap a bit between
    ''' the pair wherever Key(i) and Key(i+1) differ in that bit. For example, with 240 and 15 and
    ''' keys 255 and 15, the high nibbles swap, giving 0 and 255.
    ''' </summary>
    Private Sub Decode_KeyBit(ByRef WorkingArray() As Byte)
        Dim i, j, k, Tmp1, Tmp2, MyKey1, MyKey2, mask1, mask2 As Byte
        For i = 0 To 63 Step 2
            Tmp1 = WorkingArray(i)
            Tmp2 = WorkingArray(i + 1)
            MyKey1 = Key(i)
            MyKey2 = Key(i + 1)

            mask1 = Tmp1 And MyKey2
            mask2 = Tmp2 And (255 - MyKey2)
            ' The two masked values share no bits, so the addition acts as Or and cannot overflow
            ' a Byte.
            j = mask1 + mask2

            mask1 = Tmp2 And MyKey2
            mask2 = Tmp1 And (255 - MyKey2)
            k = mask1 + mask2


            mask1 = j And MyKey1
            mask2 = k And (255 - MyKey1)
            Tmp1 = mask1 + mask2

            mask1 = k And MyKey1
            mask2 = j And (255 - MyKey1)
            Tmp2 = mask1 + mask2
            WorkingArray(i) = Tmp1
            WorkingArray(i + 1) = Tmp2
        Next

    End Sub
    ''' <summary>
    ''' Expands a fixed seed string into 64 key bytes. The seed's character codes come first, and
    ''' then each pass doubles the length by appending bytes derived from the existing ones in
    ''' reverse order, with a running counter k that starts at 63 and wraps at 256.
    ''' </summary>
    Private Function Get_Key() As Byte()
        Dim SeedString As String = "Jane Example, Example Team, 00000000000"
        Dim i, j, b, k As Integer
        Dim p As Integer
        Dim KeyLen As Integer
        Dim TempKeyFull() As Byte = Nothing
        Dim TempKeyShort(63) As Byte


        KeyLen = Len(SeedString)
        ReDim TempKeyFull(128)
        For i = 1 To KeyLen
            TempKeyFull(i - 1) = Asc(Mid(SeedString, i, 1))
        Next
        k = 63
        Do While KeyLen < 64
            For j = KeyLen - 1 To 0 Step -1
                ' Each new byte is (byte+k) mod 256 Xor k, rotated left one bit. For byte 100 with
                ' k=63: 163 Xor 63 = 156, doubled to 312, which is over 255, so 313 And 255 = 57.
                b = (TempKeyFull(j) + k) And &HFF
                p = k Xor b
                p = p * 2
                If p > 255 Then p = p + 1
                p = p And &HFF
                TempKeyFull(KeyLen + j) = p
                k = k + 1
                If k = 256 Then k = 0
            Next
            KeyLen = 2 * KeyLen
        Loop
        ' Only the first 64 bytes are kept, whatever length the doubling reached.
        For j = 0 To 63
            TempKeyShort(j) = TempKeyFull(j)
        Next
        Return TempKeyShort
    End Function

    ''' <summary>
    ''' Returns False when the lengths differ or at the first byte that differs.
    ''' </summary>
    Private Function ArrayCompare(ByVal Array1() As Byte, ByVal Array2() As Byte) As Boolean
        Dim i As Long
        If Array1.Length <> Array2.Length Then
            Return False
        End If
        For i = 0 To Array1.Length - 1
            If Array1(i) <> Array2(i) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
