Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Runs the built FTPInstrSyncCLI.exe with mono as a user does, each test with its own HOME (where the
''' settings are stored), its own temp folder and, for a sync, its own pyftpdlib server over a folder.
''' </summary>
Public Class programtests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder named by a new GUID, so no two tests share server, local,
    ''' temp or home content, and Dispose deletes the whole tree at once.
    ''' </summary>
    Dim testfolder As String = Path.Combine(Path.GetTempPath(), "ftpinstrsynctest-" & Guid.NewGuid().ToString("N"))
    Dim serverfolder As String = Path.Combine(testfolder, "server")
    Dim localfolder As String = Path.Combine(testfolder, "local")
    Dim tempfolder As String = Path.Combine(testfolder, "tmp")
    Dim server As Process = Nothing
    ''' <summary>
    ''' Set by run each time it returns, so an assert on it refers to the most recent run call only.
    ''' </summary>
    Dim exitcode As Integer
    ''' <summary>A recent remote time, whole minutes, that the listing gives as "Mon dd HH:mm".</summary>
    Dim remotetime As Date = Date.UtcNow.Date.AddHours(-5)

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts with empty home, server and
    ''' temp folders; localfolder is not created here.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(testfolder, "home"))
        Directory.CreateDirectory(serverfolder)
        Directory.CreateDirectory(tempfolder)
    End Sub

    ''' <summary>
    ''' The server is killed before the delete because it serves files from inside testfolder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing Then server.Kill()
        Directory.Delete(testfolder, True)
    End Sub

    ''' <summary>
    ''' Runs the program with args and returns what it printed; exitcode holds its exit code.
    ''' </summary>
    Private Function run(ParamArray args() As String) As String
        ' Every argument is wrapped in double quotes so ones with spaces reach the program whole;
        ' calling run with no arguments starts the program bare, which the sync tests use to run a
        ' sync.
        Dim startinfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FTPInstrSyncCLI.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        startinfo.UseShellExecute = False
        startinfo.RedirectStandardOutput = True
        ' HOME inside the test folder keeps the program's user.config apart for each test, and
        ' TMPDIR lets syncverify check that nothing is left in the temp folder.
        startinfo.EnvironmentVariables("HOME") = Path.Combine(testfolder, "home")
        startinfo.EnvironmentVariables("TMPDIR") = tempfolder
        startinfo.EnvironmentVariables("MONO_IOMAP") = "all"
        ' With TZ set to UTC the program's listing times and file times share the zone that
        ' remotetime and GetLastWriteTimeUtc use.
        startinfo.EnvironmentVariables("TZ") = "UTC"
        Using program As Process = Process.Start(startinfo)
            ' Output is read to the end before WaitForExit, since waiting first could block once
            ' the child fills the redirected pipe.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            exitcode = program.ExitCode
            Return (output)
        End Using
    End Function

    ''' <summary>
    ''' Writes a file into the server folder with the remote time.
    ''' </summary>
    Private Sub serverfile(name As String, content() As Byte)
        Dim filename As String = Path.Combine(serverfolder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(filename))
        File.WriteAllBytes(filename, content)
        ' The server's listing reports this write time, which synccopy later compares with the
        ' downloaded file's time.
        File.SetLastWriteTimeUtc(filename, remotetime)
    End Sub

    ''' <summary>
    ''' Starts pyftpdlib over the server folder on a free port and configures the program for it.
    ''' </summary>
    Private Sub configuresync(operation As String, password As String, remotepath As String, verify As String)
        ' Port 0 makes the system choose a free port; the listener stops at once so pyftpdlib can
        ' bind that same port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The server accepts only user instr with password secret and allows writes (-w), which
        ' the deletes done by move need.
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -w -d """ & serverfolder & """ -u instr -P secret") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Polls up to 100 times at 100 ms, about ten seconds, until a TCP connection succeeds; if
        ' none does, the loop just ends and the later run fails.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Uses the eight-argument configure form: operation, address with port, username,
        ' password, remote path, local path, printpdf as "false", then verify.
        run(operation, "127.0.0.1:" & port, "instr", password, remotepath, localfolder, "false", verify)
    End Sub

    <Fact>
    Public Sub wrongformat()
        ' Three arguments fit no accepted form, so the program reports the format and exits with
        ' 1.
        Assert.Contains("Incorrect format!", run("copy", "127.0.0.1", "instr"))
        Assert.Equal(1, exitcode)
    End Sub

    <Fact>
    Public Sub configureandshow()
        ' COPY and TRUE are given in upper case; the display below shows them lower-cased.
        Assert.Contains("Configuration updated...", run("COPY", "127.0.0.1:2121", "instr", "secret", "/data/", "/tmp/local", "TRUE", "false"))
        Dim output As String = run("?")
        ' Username and password show one star per character, five for "instr" and six for
        ' "secret"; the trailing vbLf proves nothing follows the stars, and removing vbCr lets the
        ' checks hold for either line ending.
        For Each expected In {"operation:  copy", "ipaddress:  127.0.0.1:2121", "username:   *****" & vbLf, "password:   ******" & vbLf, "remotepath: /data/", "localpath:  /tmp/local", "printpdf:   true", "verify:     false"}
            Assert.Contains(expected, output.Replace(vbCr, ""))
        Next
        ' Single fails unless exactly one user.config exists under this test's HOME, and its text
        ' must not hold the plain password.
        Dim userconfig As String = Directory.GetFiles(Path.Combine(testfolder, "home"), "user.config", SearchOption.AllDirectories).Single()
        Assert.DoesNotContain("secret", File.ReadAllText(userconfig))
    End Sub

    <Fact>
    Public Sub changeonesetting()
        run("move", "127.0.0.1", "instr", "secret", "/", "/tmp/local", "false", "true")
        Assert.Contains("Parameter password updated.", run("password", "longerpassword"))
        Dim output As String = run("?").Replace(vbCr, "")
        ' Fourteen stars match "longerpassword", so the two-argument form replaced only the
        ' password while every other setting below kept its value.
        Assert.Contains("password:   " & New String("*"c, 14) & vbLf, output)
        For Each expected In {"operation:  move", "ipaddress:  127.0.0.1" & vbLf, "username:   *****" & vbLf, "remotepath: /" & vbLf, "localpath:  /tmp/local", "printpdf:   false", "verify:     true"}
            Assert.Contains(expected, output)
        Next
        ' An unknown setting name is refused and the run exits with 1.
        Assert.Contains("Parameter colour invalid.", run("colour", "red"))
        Assert.Equal(1, exitcode)
    End Sub

    <Fact>
    Public Sub reset()
        run("copy", "127.0.0.1", "instr", "secret", "/", "/tmp/local", "false", "false")
        Assert.Contains("Configuration reset.", run("reset"))
        ' After reset, showing the settings asks for a configuration instead, still with exit code
        ' 0.
        Assert.Contains("Configuration required.", run("?"))
        Assert.Equal(0, exitcode)
    End Sub

    <Fact>
    Public Sub synccopy()
        ' The folder name with a space and the pictures folder, which must not appear locally, are
        ' the cases checked below.
        serverfile("a.txt", {1, 2, 3})
        serverfile("sub/b c.dat", {4, 5})
        serverfile("pictures/p.jpg", {6})
        configuresync("copy", "secret", "/", "false")
        Dim output As String = run()
        Assert.Contains("Synchronization complete.", output)
        Assert.Equal(0, exitcode)
        Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(localfolder, "a.txt")))
        Assert.Equal({4, 5}, File.ReadAllBytes(Path.Combine(localfolder, "sub", "b c.dat")))
        ' The copy keeps the remote modification time, which the second run relies on to see files
        ' as already present.
        Assert.Equal(remotetime, File.GetLastWriteTimeUtc(Path.Combine(localfolder, "sub", "b c.dat")))
        Assert.False(Directory.Exists(Path.Combine(localfolder, "pictures")))
        Assert.True(File.Exists(Path.Combine(serverfolder, "sub", "b c.dat")))
        output = run()
        ' The second run reports files by upper-cased path and transfers nothing.
        Assert.Contains("/A.TXT : Exists locally", output)
        Assert.DoesNotContain("Transferring", output)
        ' A file that fails, here with a local folder in its place, fails the run though a later file
        ' in its folder succeeds.
        Directory.CreateDirectory(Path.Combine(localfolder, "sub", "a.txt"))
        serverfile("sub/a.txt", {7})
        ' The run ends with the error message and exit code 1.
        Assert.Contains("An error occured.", run())
        Assert.Equal(1, exitcode)
    End Sub

    <Fact>
    Public Sub syncmove()
        serverfile("data/a.txt", {1, 2, 3})
        serverfile("data/sub/b.dat", {4, 5})
        configuresync("move", "secret", "/data/", "false")
        Assert.Contains("Synchronization complete.", run())
        ' Moved files land under localfolder with the remote "data" folder kept in their path, and
        ' the server's data folder is emptied but kept.
        Assert.Equal({4, 5}, File.ReadAllBytes(Path.Combine(localfolder, "data", "sub", "b.dat")))
        Assert.True(File.Exists(Path.Combine(localfolder, "data", "a.txt")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(serverfolder, "data")))
        ' A subfolder whose local folder cannot be made, here for a file in its place, fails alone:
        ' the one after it is still moved.
        File.WriteAllBytes(Path.Combine(localfolder, "data", "sa"), {})
        serverfile("data/sa/x.txt", {7})
        serverfile("data/sb/y.txt", {8})
        Assert.Contains("An error occured.", run())
        Assert.Equal({8}, File.ReadAllBytes(Path.Combine(localfolder, "data", "sb", "y.txt")))
        ' The moved subfolder itself is removed from the server, unlike the remote root folder.
        Assert.False(Directory.Exists(Path.Combine(serverfolder, "data", "sb")))
    End Sub

    <Fact>
    Public Sub syncverify()
        ' good.md5 holds the raw 16-byte MD5 digest of good.bin; bad.md5 holds sixteen zero bytes
        ' instead, and lone.md5 has no .bin partner.
        Dim data() As Byte = {10, 20, 30}
        serverfile("data/good.bin", data)
        serverfile("data/good.md5", MD5.Create().ComputeHash(data))
        serverfile("data/bad.bin", data)
        serverfile("data/bad.md5", New Byte(15) {})
        serverfile("data/lone.md5", New Byte(15) {})
        configuresync("copy", "secret", "/data/", "true")
        Dim output As String = run()
        Assert.Contains("/data/GOOD.BIN : Verifying = PASS", output)
        Assert.Contains("/data/BAD.BIN : Verifying = FAIL,", output)
        Assert.Contains("/data/LONE.MD5 : ERROR = No file associated", output)
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(localfolder, "data", "good.bin")))
        Assert.True(File.Exists(Path.Combine(localfolder, "data", "good.md5")))
        ' A file that fails verification is not kept locally, and the temp folder must end empty.
        Assert.False(File.Exists(Path.Combine(localfolder, "data", "bad.bin")))
        Assert.Empty(Directory.GetFileSystemEntries(tempfolder))
        ' Moving a pair that is already local removes both files from the server.
        run("operation", "move")
        Assert.Contains("/data/GOOD.BIN : Exists locally", run())
        ' Both files of the pair leave the server even though neither was transferred again.
        Assert.False(File.Exists(Path.Combine(serverfolder, "data", "good.bin")))
        Assert.False(File.Exists(Path.Combine(serverfolder, "data", "good.md5")))
    End Sub

    <Fact>
    Public Sub wrongpassword()
        serverfile("a.txt", {1})
        ' The server expects "secret", so login fails; the program names the remote path it could
        ' not access and exits with 1.
        configuresync("copy", "wrong", "/", "false")
        Dim output As String = run()
        Assert.Contains("Unable to access /, check ipaddress, username and password.", output)
        Assert.Contains("Unable to connect.", output)
        Assert.Equal(1, exitcode)
    End Sub

    <Fact>
    Public Sub parselistinglines()
        ' today is mid-morning. A listed time earlier that day takes today's year and stays; a
        ' time on the next day would be later than today, so AddYears moves it back one year; a
        ' line with a year and no time gives midnight; "total 12" fits no pattern and yields
        ' Nothing.
        Dim today As New Date(2026, 12, 16, 10, 0, 0)
        ' The last regex group takes the rest of the line, so a name with a space stays whole.
        Dim folder = FTP_Instr_Sync_CLI.FTP.parselistingline("drwxr-xr-x   2 owner group 4096 Dec 16 03:25 sub dir", today)
        Assert.Equal(FTP_Instr_Sync_CLI.FTP.enumfilecontent.folder, folder.content)
        Assert.Equal("sub dir", folder.name)
        Assert.Equal(New Date(2026, 12, 16, 3, 25, 0), folder.datetime)
        Dim lastyear = FTP_Instr_Sync_CLI.FTP.parselistingline("-rw-r--r--   1 owner group 1234 Dec 17 23:59 report.pdf", today)
        Assert.Equal(FTP_Instr_Sync_CLI.FTP.enumfilecontent.fileunknown, lastyear.content)
        Assert.Equal(New Date(2025, 12, 17, 23, 59, 0), lastyear.datetime)
        Assert.Equal(1234L, lastyear.size)
        Assert.Equal("PDF", lastyear.fileextension)
        ' The double spaces in "Jan  2  2024" are collapsed before ParseExact, and the upper-cased
        ' name without extension keeps its inner space.
        Dim old = FTP_Instr_Sync_CLI.FTP.parselistingline("-rw-r--r--   1 owner group 16 Jan  2  2024 old run.md5", today)
        Assert.Equal(New Date(2024, 1, 2), old.datetime)
        Assert.Equal("OLD RUN", old.filewithoutextension)
        Assert.Null(FTP_Instr_Sync_CLI.FTP.parselistingline("total 12", today))
    End Sub

End Class
