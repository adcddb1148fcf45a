Imports System.IO
Imports Xunit

' Starts the built program under Mono as a user does and answers its dialog with xdotool.
Public Class InstallTests
    Implements IDisposable

    ''' <summary>
    ''' The program should write the chosen licence here on every successful run, so the file is
    ''' deleted before and after each test to keep a leftover copy from passing an assertion.
    ''' </summary>
    Private ReadOnly data_file As String = "/usr/share/Drabera d.o.o./DrabeRauriranje/Licenca.license"
    Private ReadOnly program_folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each test instance gets its own random temporary folder, which holds the chosen licence, the
    ''' fake registry and usually the install folder, and Dispose removes it recursively.
    ''' </summary>
    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly licence As String = Path.Combine(work, "chosen.license")
    ''' <summary>
    ''' Sixteen fresh random bytes make the content unique to this run, so the equality checks prove
    ''' the program copied this exact file.
    ''' </summary>
    Private ReadOnly bytes As Byte() = Guid.NewGuid().ToByteArray()

    Public Sub New()
        File.WriteAllBytes(licence, bytes)
        File.Delete(data_file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(data_file)
        File.Delete(Path.Combine(program_folder, "Licenca.license"))
        Directory.Delete(work, True)
    End Sub

    Private Sub SetInstallFolder(software_key As String, folder As String)
        ' The Path value is written under the software key passed in, so the theory can check both
        ' software and software/wow6432node lookups.
        Dim key = Directory.CreateDirectory(Path.Combine(work, "reg/LocalMachine", software_key, "drabera/fakturiranje/path")).FullName
        ' The folder is inserted without escaping, so it must not contain XML special characters.
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""Path"" type=""string"">" & folder & "</value></values>")
    End Sub

    Private Shared Sub Xdotool(arguments As String)
        ' The 20-second wait is not checked, so a stuck xdotool lets the test continue.
        Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False}).WaitForExit(20000)
    End Sub

    ' Runs the program from working_folder, chooses the licence (or cancels), and returns whether the error box showed; closes it.
    Private Function Run(choose As Boolean, Optional working_folder As String = "/tmp") As Boolean
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(program_folder, "Licenciranje.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = working_folder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(work, "reg")
        Using program = Process.Start(info)
            ' The --sync option waits until the dialog appears, and moving the pointer onto it and
            ' sleeping a second give it time to take input before the path is typed or Escape
            ' cancels.
            Xdotool("search --sync --name ^Molimo mousemove --window %1 5 5 sleep 1 " & If(choose, "type --delay 20 " & licence, "key Escape"))
            If choose Then Xdotool("key Return")
            ' If the program exits within 5 seconds, no error box was shown; otherwise the error
            ' window is expected and is dismissed with Return.
            If program.WaitForExit(5000) Then Return False
            Xdotool("search --sync --name ^Gre mousemove --window %1 5 5 sleep 1 key Return")
            Assert.True(program.WaitForExit(5000))
            Return True
        End Using
    End Function

    <Theory>
    <InlineData("software")>
    <InlineData("software/wow6432node")>
    Public Sub InstallsIntoDataAndRegistryFolders(software_key As String)
        SetInstallFolder(software_key, work)
        Assert.False(Run(True))
        Assert.Equal(bytes, File.ReadAllBytes(data_file))
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(work, "Licenca.license")))
        ' Mode 666 is what the chmod in FileInfo.SetAccessControl sets when the program adds an
        ' Allow FullControl rule.
        Dim mode = Process.Start(New ProcessStartInfo("stat", "-c %a " & Path.Combine(work, "Licenca.license")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Equal("666", mode.StandardOutput.ReadLine())
    End Sub

    <Fact>
    Public Sub WithoutRegistryValueInstallsIntoOwnFolder()
        ' With no registry value and "/" as the working folder, the licence must land beside the
        ' executable.
        Assert.False(Run(True, "/"))
        Assert.Equal(bytes, File.ReadAllBytes(data_file))
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(program_folder, "Licenca.license")))
    End Sub

    <Fact>
    Public Sub CancelCopiesNothing()
        SetInstallFolder("software", work)
        Assert.False(Run(False))
        Assert.False(File.Exists(data_file) OrElse File.Exists(Path.Combine(work, "Licenca.license")))
    End Sub

    <Fact>
    Public Sub MissingInstallFolderShowsErrorAfterDataCopy()
        SetInstallFolder("software", Path.Combine(work, "missing"))
        Assert.True(Run(True))
        Assert.Equal(bytes, File.ReadAllBytes(data_file))
        ' The error appears after the data copy has succeeded, and the missing install folder must
        ' not be created.
        Assert.False(Directory.Exists(Path.Combine(work, "missing")))
    End Sub
End Class
