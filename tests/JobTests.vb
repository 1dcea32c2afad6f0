Imports System.Diagnostics
Imports Microsoft.Win32

' Runs each job of the launcher as its users do: in this process where the job leaves the program
' running, else as TeldaVik.exe under mono. The working folder and settings are put back after.
Public Class JobTests
    Implements IClassFixture(Of SavedState), IDisposable

    ''' <summary>
    ''' Root of the brand's working data under the common application data folder; SavedState moves
    ''' it aside, and each test deletes it, so no test sees another's files.
    ''' </summary>
    Public Shared ReadOnly BrandFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galtenix Electric Company")
    ''' <summary>
    ''' Visual Basic's SaveSetting and GetSetting keep the DeviceSelector sections under this
    ''' current-user key, so deleting it clears every setting the program saved.
    ''' </summary>
    Public Const SettingsKey As String = "Software\VB and VBA Program Settings\DeviceSelector"
    Shared ReadOnly EagleBear As String = Path.Combine(BrandFolder, "Eagle-Bear")
    Shared ReadOnly Updates As String = Path.Combine(EagleBear, "Updates")
    Shared ReadOnly Site As String = Path.Combine(EagleBear, "www.galtenixelectric.example", "technical-support", "technical-support-downloads", "Updates")
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Shared ReadOnly MenuSystem As String = Path.Combine(Bin, "DeviceSelector.exe")
    ''' <summary>
    ''' Named from the product version of the built executable; the tests expect the program to
    ''' write it on first start and to skip clearing old files while it exists.
    ''' </summary>
    Shared ReadOnly ProdVer As String = Path.Combine(EagleBear, "ProdVer_" & FileVersionInfo.GetVersionInfo(Path.Combine(Bin, "TeldaVik.exe")).ProductVersion & ".Ver")

    ''' <summary>
    ''' Kept so Dispose can close the window a test opened.
    ''' </summary>
    Private Form As Form1

    Public Sub New()
        ' xUnit builds a new instance per test, so every test starts with no working folder and no
        ' settings.
        ClearState()
    End Sub

    Public Shared Sub ClearState()
        If Directory.Exists(BrandFolder) Then Directory.Delete(BrandFolder, True)
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' DoEvents lets the disposed window's pending messages run before the next test opens
        ' another.
        If Form IsNot Nothing Then Form.Dispose() : Application.DoEvents()
    End Sub

    ' Shows Form1 as Application.Run does, which runs Form1_Load; message boxes are answered.
    Private Function ShowForm() As Form1
        Form = New Form1
        AnswerMessageBoxes(Sub() Form.Show())
        Return Form
    End Function

    Private Function AnswerMessageBoxes(Action As Action) As List(Of String)
        Dim Titles As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, so it fires while a modal message box
        ' inside Action pumps messages, and it can close that box.
        Dim Answer As New Timer With {.Interval = 200}
        AddHandler Answer.Tick, Sub()
                                    For Each Open As Form In Application.OpenForms
                                        ' One foreign form is closed per tick because closing it
                                        ' changes Application.OpenForms during the loop; its title
                                        ' is recorded so tests can check which boxes appeared, in
                                        ' order.
                                        If Not TypeOf Open Is Form1 Then Titles.Add(Open.Text) : Open.Close() : Exit For
                                    Next
                                End Sub
        Answer.Start()
        Try
            Action()
        Finally
            Answer.Dispose()
        End Try
        Return Titles
    End Function

    Private Shared Function StartProgram(Exe As String, Optional Arguments As String = "") As Process
        ' Runs the executable under mono from the build folder; the path is quoted so spaces in it
        ' survive.
        Dim Start As New ProcessStartInfo("mono", """" & Exe & """ " & Arguments) With {.UseShellExecute = False, .WorkingDirectory = Bin}
        Return Process.Start(Start)
    End Function

    Private Shared Function RunProgram(Exe As String, Optional Arguments As String = "") As Integer
        Dim Program As Process = StartProgram(Exe, Arguments)
        ' A window left open would wait forever, so after 60 seconds the process is killed and the
        ' test fails.
        If Not Program.WaitForExit(60000) Then Program.Kill() : Throw New TimeoutException(Exe & " did not end")
        Return Program.ExitCode
    End Function

    ' The menu system runs on after the program ends: waits for the line it logs.
    Private Shared Function MenuSystemLog() As String
        Dim Log As String = Path.Combine(EagleBear, "DeviceSelector.log")
        ' 300 polls of 100 ms give the menu system up to 30 seconds to write its line in the
        ' working folder.
        For Wait As Integer = 1 To 300
            If File.Exists(Log) AndAlso File.ReadAllText(Log) <> "" Then Return File.ReadAllText(Log)
            Threading.Thread.Sleep(100)
        Next
        Return "(the menu system was not started)"
    End Function

    <Fact>
    Public Sub FirstStart_SavesBrandSettingsAndLaysOutWorkingFolder()
        ShowForm()
        Assert.Equal("Eagle-Bear Configurator", GetSetting("DeviceSelector", "Brand", "BrandInstallName"))
        Assert.Equal("Galtenix Electric Company", GetSetting("DeviceSelector", "Brand", "Name"))
        Assert.Equal("True", GetSetting("DeviceSelector", "Brand", "WebUpdate"))
        ' The stored working path joins the brand folder name with a backslash, so the expected
        ' path swaps that one separator.
        Assert.Equal(BrandFolder.Replace("/Galtenix", "\Galtenix"), GetSetting("DeviceSelector", "Brand", "WorkingPath"))
        Assert.Equal(Application.StartupPath, GetSetting("DeviceSelector", "Brand", "InstallPath"))
        Assert.True(Directory.Exists(Updates))
        Assert.Equal(EagleBear, Path.GetFullPath(Environment.CurrentDirectory))
        Assert.True(File.Exists(ProdVer))
    End Sub

    <Fact>
    Public Sub NewVersion_DeletesStaleFilesOnlyOnce()
        Directory.CreateDirectory(Updates)
        ' Stale and Kept show which files the version clean-up removes: .enc, .txt and .dat in
        ' Updates and .exe, .txt and .ver at the top, while an .exe in Updates and .dat or .enc at
        ' the top stay.
        Dim Stale() As String = {"Updates/a.enc", "Updates/b.txt", "Updates/c.dat", "d.exe", "e.txt", "f.ver"}
        Dim Kept() As String = {"Updates/g.exe", "h.dat", "i.enc"}
        For Each Name As String In Stale.Concat(Kept)
            File.WriteAllText(Path.Combine(EagleBear, Name), Name)
        Next
        ShowForm().Dispose()
        Assert.All(Stale, Sub(Name) Assert.False(File.Exists(Path.Combine(EagleBear, Name)), Name))
        Assert.All(Kept, Sub(Name) Assert.True(File.Exists(Path.Combine(EagleBear, Name)), Name))

        ' The first start wrote the version marker, so a second start of the same version must
        ' leave this new file alone.
        File.WriteAllText(Path.Combine(Updates, "a.enc"), "")
        ShowForm()
        Assert.True(File.Exists(Path.Combine(Updates, "a.enc")), "the same version cleared again")
    End Sub

    <Fact>
    Public Sub InstalledMenuSystem_IsStarted()
        Directory.CreateDirectory(Updates)
        ' An existing version marker skips the clean-up, and the installed menu system is started
        ' rather than downloaded; the program must end with exit code 0.
        File.WriteAllText(ProdVer, "")
        File.Copy(MenuSystem, Path.Combine(EagleBear, "DeviceSelector.exe"))
        Assert.Equal(0, RunProgram(Path.Combine(Bin, "TeldaVik.exe")))
        Assert.StartsWith(EagleBear & " ", MenuSystemLog())
    End Sub

    <Fact>
    Public Sub ProgramsFolder_IsCopiedAndStarted()
        Dim Install As String = Path.Combine(Path.GetTempPath(), "TeldaVik-install-test")
        If Directory.Exists(Install) Then Directory.Delete(Install, True)
        ' A Programs folder beside the executable, with its Updates subfolder, is expected to be
        ' copied into the working folder and its menu system started from there.
        Directory.CreateDirectory(Path.Combine(Install, "Programs", "Updates"))
        File.Copy(Path.Combine(Bin, "TeldaVik.exe"), Path.Combine(Install, "TeldaVik.exe"))
        File.Copy(MenuSystem, Path.Combine(Install, "Programs", "DeviceSelector.exe"))
        File.WriteAllText(Path.Combine(Install, "Programs", "Meters.dat"), "meters")
        File.WriteAllText(Path.Combine(Install, "Programs", "Updates", "Meters.enc"), "update")
        Try
            Assert.Equal(0, RunProgram(Path.Combine(Install, "TeldaVik.exe")))
            Assert.StartsWith(EagleBear & " ", MenuSystemLog())
            Assert.Equal("meters", File.ReadAllText(Path.Combine(EagleBear, "Meters.dat")))
            Assert.Equal("update", File.ReadAllText(Path.Combine(Updates, "Meters.enc")))
        Finally
            Directory.Delete(Install, True)
        End Try
    End Sub

    <Fact>
    Public Sub Download_IsUnpackedAndStarted()
        ' The download address is mirrored as a folder inside the working folder; the packed menu
        ' system placed there is expected to be fetched, unpacked under its stored name and
        ' started.
        Directory.CreateDirectory(Site)
        File.WriteAllBytes(Path.Combine(Site, "DeviceSelector.enc"), Packer.Pack(MenuSystem, "DeviceSelector.exe"))
        Assert.Equal(0, RunProgram(Path.Combine(Bin, "TeldaVik.exe")))
        Assert.StartsWith(EagleBear & " ", MenuSystemLog())
        Assert.Equal(File.ReadAllBytes(MenuSystem), File.ReadAllBytes(Path.Combine(EagleBear, "DeviceSelector.exe")))
        ' After a successful download the program is expected to set its own update setting to
        ' Disabled.
        Assert.Equal("Disabled", GetSetting("DeviceSelector", "Program", "Update"))
    End Sub

    <Fact>
    Public Sub DownloadFailure_SaysWhyAndShowsOk()
        ' With no site folder the download fails, and the window lists the reason, shows Ok and
        ' takes the brand install name as its title.
        Dim Lines As ListBox = ShowForm().Controls("ListBox1")
        Assert.Equal("Downloading Eagle-Bear Configurator Menu System..Failed", Lines.Items(0))
        Assert.Equal(" nessasary files", Lines.Items(3))
        Assert.True(Form.Controls("Button1").Visible)
        Assert.Equal("Eagle-Bear Configurator", Form.Text)
    End Sub

    <Fact>
    Public Sub CorruptedDownload_IsSavedAsHtml()
        Directory.CreateDirectory(Site)
        ' A page that is not a packed file is expected to be kept as HTML, with no executable
        ' written.
        Dim Page() As Byte = Text.Encoding.ASCII.GetBytes("<html>Blocked by the firewall</html>")
        File.WriteAllBytes(Path.Combine(Site, "DeviceSelector.enc"), Page)
        Try
            ShowForm()
        Catch ex As ComponentModel.Win32Exception
            ' Mono cannot open a document with Process.Start: the window's lines stop here.
        End Try
        Assert.Equal(Page, File.ReadAllBytes(Path.Combine(EagleBear, "DeviceSelector.html")))
        Assert.False(File.Exists(Path.Combine(EagleBear, "DeviceSelector.exe")))
    End Sub

    <Fact>
    Public Sub OkButton_EndsProgram()
        Dim Program As Process = StartProgram(Path.Combine(Bin, "TeldaVik.exe"))
        ' xdotool waits for the window by title, focuses it and sends Tab then space to press Ok;
        ' it is retried up to 20 times because the window may not exist yet.
        Dim PressOk As New ProcessStartInfo("xdotool", "search --sync --name ""Eagle-Bear Configurator"" windowfocus --sync key Tab space") With {.UseShellExecute = False}
        Try
            For Attempt As Integer = 1 To 20
                Process.Start(PressOk).WaitForExit(10000)
                If Program.WaitForExit(1000) Then Exit For
            Next
            Assert.True(Program.HasExited, "Ok did not end the program")
            Assert.Equal(0, Program.ExitCode)
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Remove_ClearsWorkingFolderAndSettings()
        ' A first start lays out the working folder and the Updates folder the files go into.
        ShowForm().Dispose()
        ' Files with the extensions Remove deletes: .enc, .txt, .dat and .con in Updates, .exe,
        ' .txt and .con at the top; Meters.bin below must be kept.
        Dim Owned() As String = {"Updates/a.enc", "Updates/b.txt", "Updates/c.dat", "Updates/d.con", "e.exe", "f.txt", "g.con"}
        For Each Name As String In Owned
            File.WriteAllText(Path.Combine(EagleBear, Name), Name)
        Next
        File.WriteAllText(Path.Combine(Updates, "Meters.bin"), "")
        Assert.Equal(0, RunProgram(Path.Combine(Bin, "TeldaVik.exe"), "/Remove"))
        Assert.All(Owned, Sub(Name) Assert.False(File.Exists(Path.Combine(EagleBear, Name)), Name))
        Assert.True(File.Exists(Path.Combine(Updates, "Meters.bin")), "a file it does not own was deleted")
        ' GetAllSettings returns Nothing once the Brand section is gone.
        Assert.Null(GetAllSettings("DeviceSelector", "Brand"))

        ' The first /Remove deleted the settings, so WorkingPath is saved again to point the
        ' second run at the emptied folders, which it must delete up to the brand folder.
        SaveSetting("DeviceSelector", "Brand", "WorkingPath", BrandFolder)
        For Each Left As String In Directory.GetFiles(EagleBear, "*", SearchOption.AllDirectories)
            File.Delete(Left)
        Next
        Assert.Equal(0, RunProgram(Path.Combine(Bin, "TeldaVik.exe"), "/Remove"))
        Assert.False(Directory.Exists(BrandFolder), "the empty folders stayed")
    End Sub

    <Fact>
    Public Sub DecodeByteArray_ReturnsStoredNameAndBytes()
        Dim Meters(5000) As Byte
        ' A fixed seed gives the same 5001 bytes on every run.
        Call New Random(7).NextBytes(Meters)
        Dim Source As String = Path.GetTempFileName()
        File.WriteAllBytes(Source, Meters)
        Dim Packed() As Byte = Packer.Pack(Source, "Meters.dat")
        File.Delete(Source)
        Form = New Form1
        ' DecodeByteArray returns the stored name and is expected to replace the caller's array
        ' with the file's bytes alone, header and padding gone, which the next assertion checks.
        Assert.Equal("Meters.dat", Form.DecodeByteArray(Packed))
        Assert.Equal(Meters, Packed)

        ' "Eagle-Bear" stored as "a", packed from the first commit's Form1: fails when its key, order or header change.
        Dim Hex As String = "0524222500422020201e202056327300643024204c215400646030056c600550240011034029407162420404400020010a090000284110046640402360011449"
        Dim Frozen() As Byte = Enumerable.Range(0, 64).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray()
        Dim Name As String = Nothing
        ' Wrapped so any message box it opens is closed instead of blocking the test.
        AnswerMessageBoxes(Sub() Name = Form.DecodeByteArray(Frozen))
        Assert.Equal("a", Name)
        Assert.Equal("Eagle-Bear", Text.Encoding.ASCII.GetString(Frozen))
    End Sub

    <Fact>
    Public Sub DecodeByteArray_RefusesInvalidFiles()
        Dim Packed() As Byte = Packer.Pack(MenuSystem, "DeviceSelector.exe")
        Dim OneByteLonger(Packed.Length) As Byte
        Packed.CopyTo(OneByteLonger, 0)
        Form = New Form1
        ' Three bad inputs: empty, a length one past a multiple of 64, and two zero blocks; each
        ' must show exactly one box titled Error, return an empty name and leave the caller's
        ' array unchanged.
        For Each Encoded As Byte() In {New Byte() {}, OneByteLonger, New Byte(127) {}}
            Dim Original() As Byte = Encoded
            Dim Name As String = Nothing
            Assert.Equal({"Error"}, AnswerMessageBoxes(Sub() Name = Form.DecodeByteArray(Encoded)))
            Assert.Equal("", Name)
            Assert.Same(Original, Encoded)
        Next
    End Sub
End Class

' Moves the working folder and the DeviceSelector settings aside for the tests, and back after them.
Public Class SavedState
    Implements IDisposable

    Private ReadOnly FolderBackup As String = JobTests.BrandFolder & ".tests-backup"
    Private Const SettingsBackup As String = JobTests.SettingsKey & ".tests-backup"

    ''' <summary>
    ''' xUnit creates this class fixture once before the first JobTests test and disposes it after
    ''' the last, so the user's folder and settings stay out of the way during all of them.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(JobTests.BrandFolder) Then Directory.Move(JobTests.BrandFolder, FolderBackup)
        MoveKey(JobTests.SettingsKey, SettingsBackup)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' What the last test left is cleared first, since Directory.Move fails when the target
        ' exists.
        JobTests.ClearState()
        If Directory.Exists(FolderBackup) Then Directory.Move(FolderBackup, JobTests.BrandFolder)
        MoveKey(SettingsBackup, JobTests.SettingsKey)
    End Sub

    ''' <summary>
    ''' The registry has no rename, so a key is moved by copying its tree and then deleting the
    ''' source.
    ''' </summary>
    Private Shared Sub MoveKey(From As String, Into As String)
        Using Source As RegistryKey = Registry.CurrentUser.OpenSubKey(From)
            ' Nothing to move when the key is absent.
            If Source Is Nothing Then Return
            CopyKey(Source, Registry.CurrentUser.CreateSubKey(Into))
        End Using
        Registry.CurrentUser.DeleteSubKeyTree(From)
    End Sub

    ''' <summary>
    ''' Copies the values, then recurses into each subkey, creating it under the target; the target
    ''' is closed once its subtree is written.
    ''' </summary>
    Private Shared Sub CopyKey(Source As RegistryKey, Target As RegistryKey)
        For Each Name As String In Source.GetValueNames()
            Target.SetValue(Name, Source.GetValue(Name))
        Next
        For Each Name As String In Source.GetSubKeyNames()
            CopyKey(Source.OpenSubKey(Name), Target.CreateSubKey(Name))
        Next
        Target.Close()
    End Sub
End Class
