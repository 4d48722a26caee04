' Command-line tool that keeps its connection and sync settings encrypted in the application
' settings and mirrors a remote FTP folder tree into a local folder. Main either rewrites or
' resets the stored configuration, or loads it and runs a sync. For a sync, getcontents first
' walks the remote tree into rootfolder while counting folders, files and bytes, then
' syncronisefolder walks that tree depth-first and downloads new or changed files. With verify on,
' each data file and its MD5 companion go to a per-run quarantine folder, are checked by testfile,
' and are only then copied locally; with operation "move", remote files and emptied folders are
' deleted after success. All routines share the module-level setting fields, so argument parsing
' or loadsettings must fill them before any sync call.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Module main

    ''' <summary>
    ''' Process exit codes set through Environment.ExitCode; every failure path in this module uses
    ''' invalid (1).
    ''' </summary>
    Public Enum ExitCodes

        '''<summary>success</summary>
        success = 0

        '''<summary>invalid</summary>
        invalid = 1
    End Enum

    ''' <summary>
    ''' Settings shared by every routine, all held as text. operation is compared to "move",
    ''' printpdf to "true", and verify is converted to Boolean wherever it is tested, so verify must
    ''' hold text such as "true" or "false".
    ''' </summary>
    Dim operation As String = ""
    Dim ipaddress As String = ""
    Dim username As String = ""
    Dim password As String = ""
    Dim remotepath As String = ""
    Dim localpath As String = ""
    Dim printpdf As String = ""
    Dim verify As String = ""
    Dim quarantinepath As String = ""

    ''' <summary>
    ''' Result of testfile; the shown code assigns only good, bad and unknown.
    ''' </summary>
    Enum enumverifystatus As Byte
        unknown = 0
        good = 1
        bad = 2
        folder = 3
        foldererror = 4
    End Enum

    ''' <summary>
    ''' Root of the remote tree built by getcontents; the three counters below are its running
    ''' totals, reset in Main before each scan and shown in the progress block.
    ''' </summary>
    Public rootfolder As New FTP.classfolderitem
    Public foundfolders As Long
    Public foundfiles As Long
    Public foundtotalsize As Long

    Sub Main()

        Dim success As Boolean = True

        ' Version is shown as the major number followed by a letter for the minor number, so
        ' version 2.1 prints "2B" (Asc("A") + 1).
        Console.WriteLine(My.Application.Info.Title & ", code " & My.Application.Info.ProductName & " version " & My.Application.Info.Version.Major.ToString & Chr(Asc("A") + My.Application.Info.Version.Minor) & "-" & FTP.ftpBackendCode)
        Console.WriteLine()

        If FTP.ftpBackendThere = False Then
            Console.WriteLine("FTP backend missing.")
            Exit Sub
        End If

        ' GetCommandLineArgs includes the program path at index 0, so a length of 9 means all
        ' eight settings were passed, in the same order as the usage text.
        If Environment.GetCommandLineArgs.Length = 9 Then

            ' operation, printpdf and verify are lowered so the later comparisons with "move" and
            ' "true" ignore the case typed.
            operation = Environment.GetCommandLineArgs(1).ToLower
            ipaddress = Environment.GetCommandLineArgs(2)
            username = Environment.GetCommandLineArgs(3)
            password = Environment.GetCommandLineArgs(4)
            remotepath = Environment.GetCommandLineArgs(5)
            localpath = Environment.GetCommandLineArgs(6)
            printpdf = Environment.GetCommandLineArgs(7).ToLower
            verify = Environment.GetCommandLineArgs(8).ToLower

            savesettings()

            Console.WriteLine("Configuration updated...")

            outputsettings()

            Environment.ExitCode = ExitCodes.success
            Exit Sub

        ElseIf Environment.GetCommandLineArgs.Length = 3 Then

            ' A length of 3 means one name/value pair; only these eight names are accepted,
            ' matched without regard to case.
            If {"operation",
                    "ipaddress",
                    "username",
                    "password",
                    "remotepath",
                    "localpath",
                    "printpdf",
                    "verify"
                }.Contains(Environment.GetCommandLineArgs(1).ToLower) Then

                ' The stored configuration is loaded first so that only the named field changes
                ' before everything is saved back. If nothing is stored yet, loadsettings ends the
                ' process, so a full eight-value configuration must exist before single values can
                ' be set.
                success = loadsettings()

                If success Then
                    Select Case Environment.GetCommandLineArgs(1).ToLower
                        Case "operation"
                            operation = Environment.GetCommandLineArgs(2).ToLower
                        Case "ipaddress"
                            ipaddress = Environment.GetCommandLineArgs(2)
                        Case "username"
                            username = Environment.GetCommandLineArgs(2)
                        Case "password"
                            password = Environment.GetCommandLineArgs(2)
                        Case "remotepath"
                            remotepath = Environment.GetCommandLineArgs(2)
                        Case "localpath"
                            localpath = Environment.GetCommandLineArgs(2)
                        Case "printpdf"
                            printpdf = Environment.GetCommandLineArgs(2).ToLower
                        Case "verify"
                            verify = Environment.GetCommandLineArgs(2).ToLower
                    End Select

                    Console.WriteLine()
                    Console.WriteLine("Parameter " & Environment.GetCommandLineArgs(1) & " updated.")
                    savesettings()
                End If

                ' Settings are saved only when loading succeeded; a stored configuration with the
                ' wrong field count leaves the exit code at invalid.
                Environment.ExitCode = If(success, ExitCodes.success, ExitCodes.invalid)
                Exit Sub
            Else
                Console.WriteLine("Parameter " & Environment.GetCommandLineArgs(1) & " invalid.")
                Environment.ExitCode = ExitCodes.invalid
                Exit Sub
            End If


        ElseIf Environment.GetCommandLineArgs.Length = 1 Then

            ' With no arguments the stored configuration is loaded and printed, and execution
            ' falls through to the sync below.
            success = loadsettings()
            outputsettings()

            If Not success Then
                Environment.ExitCode = ExitCodes.invalid
                Exit Sub
            End If

        ElseIf Environment.GetCommandLineArgs.Length = 2 Then

            ' "?" only shows the stored configuration; "reset" overwrites it with an encrypted
            ' empty configuration.
            If Environment.GetCommandLineArgs(1) = "?" Then

                loadsettings()
                outputsettings()
                Environment.ExitCode = ExitCodes.success
                Exit Sub

            ElseIf Environment.GetCommandLineArgs(1).ToLower = "reset" Then

                writingsettings("")
                Console.WriteLine("Configuration reset.")
                Environment.ExitCode = ExitCodes.success
                Exit Sub

            Else

                Console.WriteLine("Incorrect format!")
                Environment.ExitCode = ExitCodes.invalid
                Exit Sub

            End If

        Else

            Console.WriteLine("Incorrect format!")
            Console.WriteLine("[operation (copy/move)] [ipaddress] [username] [password] [remotepath] [localpath] [printpdf] [verify]")
            Environment.ExitCode = ExitCodes.invalid
            Exit Sub

        End If


        ' A trailing backslash is removed because remote paths are appended directly to localpath;
        ' for example "C:\Sync\" becomes "C:\Sync" before the remote path is added.
        If localpath.Last = "\" Then
            localpath = localpath.Substring(0, localpath.Length - 1)
        End If


        If success Then

            ' The quarantine folder name carries the current UTC file time, so every run gets its
            ' own folder under the user's temp directory. If it cannot be created, End stops the
            ' process at once.
            If verify Then
                quarantinepath = My.Computer.FileSystem.SpecialDirectories.Temp & "\FTPInstrSync-" & Now.ToFileTimeUtc.ToString & "\"

                Try
                    Directory.CreateDirectory(quarantinepath)
                Catch ex As Exception
                    Console.WriteLine("Unable to create quarantine path. " & quarantinepath)
                    End
                End Try

            End If

            Console.WriteLine("Attempting to connect to " & ipaddress & "...")
            Console.WriteLine()

            ' The scan starts at the configured remote path. The whole tree is listed before any
            ' transfer so the counters are complete when synchronisation begins.
            rootfolder = New FTP.classfolderitem(remotepath)

            foundfolders = 0
            foundfiles = 0
            foundtotalsize = 0
            success = getcontents(rootfolder)
            Console.WriteLine()

            If success Then

                ' The local mirror of the remote root is localpath followed by remotepath; it is
                ' created when missing, and failure stops the sync.
                If Directory.Exists(localpath & remotepath) = False Then
                    Try
                        Directory.CreateDirectory(localpath & remotepath)
                    Catch ex As Exception
                        Console.WriteLine("Unable to access localpath!")
                        success = False
                    End Try
                End If

            End If

            If success Then

                Console.WriteLine("Synchronizing...")

                ' foundfiles from the scan is passed as the file total; with verify on, it
                ' excludes MD5 files.
                success = syncronisefolder(rootfolder, foundfiles, 0)

                Console.WriteLine()

                If success Then
                    Console.WriteLine("Synchronization complete.")
                Else
                    Console.WriteLine("An error occured.")
                End If

            Else

                Console.WriteLine("Unable to connect.")

            End If

            ' The FTP session is closed whenever a sync was attempted, whether or not it
            ' succeeded.
            FTP.CloseFTPSession()
        End If

        If success Then
            Environment.ExitCode = ExitCodes.success
        Else
            Environment.ExitCode = ExitCodes.invalid
        End If

        ' The whole quarantine folder is removed recursively, which also clears any downloads left
        ' there by files that failed.
        If verify Then
            Try
                Directory.Delete(quarantinepath, True)
            Catch ex As Exception
                Console.WriteLine("Unable to remove quarantine path. " & quarantinepath)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Decrypts the stored configuration and splits it into the eight setting fields. Returns False
    ''' when the field count is wrong. When nothing is configured it prints the usage text and ends
    ''' the process with exit code success, so callers never get a return value in that case.
    ''' </summary>
    Public Function loadsettings() As Boolean

        ' The passphrase must match the one in writingsettings, or the stored text cannot be
        ' decrypted back.
        Dim s3des As New modEncryptTripleDES.classSimple3Des("YOUR_SETTINGS_PASSPHRASE")
        Dim decryptedsetting As String

        Dim success As Boolean = True

        Console.WriteLine("Loading configuration...")

        decryptedsetting = s3des.DecryptData(My.Settings.configuration)

        ' An empty result is treated as "not configured". End terminates the whole program here,
        ' not only this function.
        If decryptedsetting = "" Then
            Console.WriteLine("Configuration required.")
            Console.WriteLine("[operation (copy/move)] [ipaddress] [username] [password] [remotepath] [localpath] [printpdf] [verify]")
            Environment.ExitCode = ExitCodes.success
            End
        End If

        If success Then

            ' Fields are tab-separated, so no setting value may contain a tab; one extra tab gives
            ' nine fields and the configuration is rejected as invalid.
            Dim delimitedsetting() As String = decryptedsetting.Split(vbTab)

            ' Field order must match savesettings: operation, ipaddress, username, password,
            ' remotepath, localpath, printpdf, verify.
            If delimitedsetting.Length = 8 Then
                operation = delimitedsetting(0)
                ipaddress = delimitedsetting(1)
                username = delimitedsetting(2)
                password = delimitedsetting(3)
                remotepath = delimitedsetting(4)
                localpath = delimitedsetting(5)
                printpdf = delimitedsetting(6)
                verify = delimitedsetting(7)
            Else
                Console.WriteLine("Configuration invalid.")
                success = False
            End If

        End If

        Return (success)

    End Function

    ''' <summary>
    ''' Joins the eight setting fields with tabs in the order loadsettings expects and stores them
    ''' encrypted.
    ''' </summary>
    Public Function savesettings() As Boolean

        Return (writingsettings(operation & vbTab &
                                ipaddress & vbTab &
                                username & vbTab &
                                password & vbTab &
                                remotepath & vbTab &
                                localpath & vbTab &
                                printpdf & vbTab &
                                verify))

    End Function

    ''' <summary>
    ''' Encrypts the given text and saves it as the configuration setting. Any exception from
    ''' encrypting or saving turns into a False return. An empty string is how "reset" clears the
    ''' configuration.
    ''' </summary>
    Public Function writingsettings(config As String) As Boolean

        Dim success As Boolean = True

        Try
            Dim s3des As New modEncryptTripleDES.classSimple3Des("YOUR_SETTINGS_PASSPHRASE")
            ' My.Settings.Save is needed to persist the value; assigning the property alone
            ' changes only the in-memory setting.
            My.Settings.configuration = s3des.EncryptData(config)
            My.Settings.Save()
        Catch ex As Exception
            success = False
        End Try

        Return (success)

    End Function

    ''' <summary>
    ''' Prints the current settings. Username and password are replaced by the same number of
    ''' asterisks, so only their lengths appear.
    ''' </summary>
    Public Sub outputsettings()

        Console.WriteLine("  operation:  " & operation)
        Console.WriteLine("  ipaddress:  " & ipaddress)
        Console.WriteLine("  username:   " & New String("*", username.Length))
        Console.WriteLine("  password:   " & New String("*", password.Length))
        Console.WriteLine("  remotepath: " & remotepath)
        Console.WriteLine("  localpath:  " & localpath)
        Console.WriteLine("  printpdf:   " & printpdf)
        Console.WriteLine("  verify:     " & verify)
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Lists one remote folder and recursively fills selectedfolder with its subfolders and files,
    ''' updating the shared counters and redrawing a three-line progress block. Returns whether this
    ''' folder's own listing succeeded.
    ''' </summary>
    Public Function getcontents(ByRef selectedfolder As FTP.classfolderitem)

        Dim listing As New List(Of FTP.classfileitem)
        ' Static, so the console row of the progress block survives across the recursive calls; -1
        ' means the block has not been printed yet.
        Static line As Integer = -1
        Dim success As Boolean

        success = FTP.GetContentsListing(username, password, selectedfolder.path, ipaddress, listing)

        If success Then

            ' Both lists are replaced on each call, so rescanning a folder item discards earlier
            ' results.
            selectedfolder.contentfolders = New List(Of FTP.classfolderitem)
            selectedfolder.contentfiles = New List(Of FTP.classfileitem)

            For Each itm In listing

                ' Entries that are not a single plain name are skipped, and so is an entry named
                ' "pictures" (any case) directly under the root "/".
                If IsLocalEntryName(itm.name) AndAlso (selectedfolder.path <> "/" OrElse Not itm.name.ToLower = "pictures") Then

                    If itm.content = FTP.enumfilecontent.folder Then

                        Dim newfolder As FTP.classfolderitem

                        foundfolders += 1

                        ' Moving the cursor back to the saved row makes each update overwrite the
                        ' previous progress block instead of scrolling.
                        If Not line = -1 Then
                            Console.CursorTop = line
                        End If

                        Console.WriteLine("Found..." & vbCrLf & "   " & foundfolders.ToString & " folders" & vbCrLf & "   " & foundfiles.ToString & " files (total size " & foundtotalsize.ToString & " bytes)")

                        ' The block is three lines (two embedded line breaks), so its first row is
                        ' the cursor row minus three once it has been written.
                        If line < 0 Then line = Console.CursorTop - 3

                        newfolder = New FTP.classfolderitem(itm.name, itm.datetime, selectedfolder.path)

                        ' The subfolder is listed fully before it is added, so the tree is built
                        ' depth-first.
                        getcontents(newfolder)
                        selectedfolder.contentfolders.Add(newfolder)

                    Else

                        Dim newfile As FTP.classfileitem

                        newfile = New FTP.classfileitem(itm.name, itm.datetime, FTP.enumfilecontent.fileunknown, itm.size)

                        If Not line = -1 Then
                            Console.CursorTop = line
                        End If

                        ' With verify on, MD5 files are kept in the tree but left out of the file
                        ' count and total size, so the totals describe data files only.
                        If Not CBool(verify) OrElse Not itm.fileextension = "MD5" Then
                            foundfiles += 1
                            foundtotalsize += newfile.size
                        End If

                        Console.WriteLine("Found..." & vbCrLf & "   " & foundfolders.ToString & " folders" & vbCrLf & "   " & foundfiles.ToString & " files (total size " & foundtotalsize.ToString & " bytes)")

                        If line < 0 Then line = Console.CursorTop - 3

                        selectedfolder.contentfiles.Add(newfile)
                    End If
                End If

            Next

        Else
            Console.WriteLine("Unable to access " & selectedfolder.path & ", check ipaddress, username and password.")
        End If


        Return (success)

    End Function

    ''' <summary>
    ''' Accepts only a non-empty single path component: ".", ".." and any name containing "/" or "\"
    ''' are rejected, so appending the name to a local or remote folder path never leaves that
    ''' folder.
    ''' </summary>
    Private Function IsLocalEntryName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso
               name <> "." AndAlso
               name <> ".." AndAlso
               name.IndexOfAny({"/"c, "\"c}) < 0
    End Function

    ''' <summary>
    ''' Mirrors one folder: subfolders first, recursively, then its own files, then in move mode the
    ''' remote folder itself. Returns True only when neither this folder nor any folder below it had
    ''' a failure.
    ''' </summary>
    Private Function syncronisefolder(ByRef selectedfolder As FTP.classfolderitem, ByRef totalfiles As Long, ByRef completedfiles As Long) As Boolean
        ' return true if successful sync

        Dim success As Boolean = True
        ' Set when any subfolder or file of this folder fails, so that a later success does not
        ' hide it.
        Dim folderfailed As Boolean = False
        ' Filled by testfile with "pass" or "fail" plus both hashes, and printed in capitals when
        ' a check fails.
        Dim status As String = ""

        For Each subfolder In selectedfolder.contentfolders

            ' subfolder.path is the full remote path, so the local folder is localpath with that
            ' path appended.
            If Not Directory.Exists(localpath & subfolder.path) Then

                Try
                    Directory.CreateDirectory(localpath & subfolder.path)
                Catch ex As Exception
                    success = False
                End Try
            End If

            ' A subfolder whose local directory could not be created is not descended into.
            If success Then
                success = syncronisefolder(subfolder, totalfiles, completedfiles)
            End If

            ' A failing subfolder is kept in folderfailed, and success starts over so it does not
            ' skip its siblings or this folder's own files.
            If Not success Then folderfailed = True
            success = True

        Next


        ' datafile and verifyfile keep their values from one file to the next; in verify mode they
        ' are reassigned whenever an MD5 file is processed.
        Dim datafile As FTP.classfileitem = Nothing
        Dim verifyfile As FTP.classfileitem = Nothing

        Dim extensioncount As Integer
        Dim localtime As Date
        Dim localsize As Long

        For Each fileitem As FTP.classfileitem In selectedfolder.contentfiles

            ' Each file starts as successful; earlier failures are kept in folderfailed.
            success = True

            ' In verify mode only MD5 files start any work; a data file is handled through its MD5
            ' partner, and data files without one are only reported, in move mode, at the end.
            If verify Then

                If fileitem.fileextension = "MD5" Then
                    verifyfile = fileitem
                    extensioncount = 0

                    ' Counts every file with the same name minus extension, the MD5 file itself
                    ' included. For "REPORT.PDF" and "REPORT.MD5", extensioncount is 2 and
                    ' datafile is REPORT.PDF.
                    For count As Integer = 0 To selectedfolder.contentfiles.Count - 1
                        If selectedfolder.contentfiles(count).filewithoutextension = fileitem.filewithoutextension Then
                            extensioncount += 1
                            If Not selectedfolder.contentfiles(count).fileextension = "MD5" Then
                                datafile = selectedfolder.contentfiles(count)
                            End If
                        End If
                    Next

                    ' Exactly two matches means one MD5 file and one data file; 1 means the MD5
                    ' file stands alone, and more means several data files share its name.
                    If extensioncount = 2 Then
                        Dim datafilepath As String
                        Dim hashfilepath As String


                        ' get remote files

                        Console.Write("  " & selectedfolder.path & datafile.name.ToUpper & " : Verifying")

                        ' The MD5 file is downloaded first and the data file only if that worked;
                        ' both land in the quarantine folder, not in the mirror.
                        success = DownloadFileSetWriteTime("ftp://" & ipaddress & selectedfolder.path, quarantinepath, verifyfile)

                        If success Then success = DownloadFileSetWriteTime("ftp://" & ipaddress & selectedfolder.path, quarantinepath, datafile)
                        ' test and report
                        If success Then

                            datafilepath = quarantinepath & datafile.name
                            hashfilepath = quarantinepath & verifyfile.name

                            ' Anything other than good, including unknown when the MD5 file has
                            ' the wrong length or cannot be read, counts as a failed check and
                            ' stops further work on this pair.
                            If testfile(datafilepath, hashfilepath, status) = enumverifystatus.good Then
                                ' good
                                Console.WriteLine(" = PASS")
                            Else
                                ' bad
                                Console.WriteLine(" = " & status.ToUpper)
                                success = False
                            End If

                        End If

                        If success Then

                            ' The mirror path of the data file; Windows accepts the mixed "/" and
                            ' "\" separators.
                            Dim localpathfile As String = localpath & selectedfolder.path & "/" & datafile.name

                            ' When the file is missing, the OrElse test below stops at
                            ' File.Exists, so a localtime left over from an earlier file is never
                            ' compared.
                            If File.Exists(localpathfile) Then
                                Dim currenttime = File.GetLastWriteTime(localpathfile)
                                ' Seconds are dropped so the local time compares at minute
                                ' resolution. DownloadFileSetWriteTime sets the write time to the
                                ' listing time, so an unchanged file compares equal on the next
                                ' run and is not fetched again.
                                localtime = New Date(currenttime.Year, currenttime.Month, currenttime.Day, currenttime.Hour, currenttime.Minute, 0)
                                localsize = My.Computer.FileSystem.GetFileInfo(localpathfile).Length
                            Else
                                localsize = 0
                            End If


                            ' A copy is needed when the local file is missing, older than the
                            ' remote listing time, or of a different size.
                            If Not File.Exists(localpathfile) OrElse datafile.datetime > localtime OrElse datafile.size <> localsize Then
                                '   copy files to localpath if file doesn't exist or is newer or size is different
                                '   printpdf

                                Try
                                    ' Both verified files are copied from quarantine into the
                                    ' mirror, overwriting any existing local copies.
                                    File.Copy(quarantinepath & datafile.name, localpath & selectedfolder.path & "\" & datafile.name, True)
                                Catch ex As Exception
                                    success = False
                                End Try

                                Try
                                    File.Copy(quarantinepath & verifyfile.name, localpath & selectedfolder.path & "\" & verifyfile.name, True)
                                Catch ex As Exception
                                    success = False
                                End Try

                                'print pdf files
                                If success AndAlso printpdf = "true" AndAlso datafile.fileextension = "PDF" Then
                                    ' Printing uses the local copy; the remote name is used only
                                    ' in the console message.
                                    success = PrintPDFFile(selectedfolder.path & datafile.name, localpathfile)
                                End If

                                ' In move mode the remote data file is deleted only after the
                                ' copy, and any printing, succeeded. Its MD5 file is deleted only
                                ' once the data file is gone, so a remaining data file keeps its
                                ' checksum on the server.
                                If success And operation = "move" Then
                                    Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Moving...")
                                    success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, datafile.name)
                                    ' The MD5 file stays with its data file when that one could
                                    ' not be deleted.
                                    If success Then
                                        Console.WriteLine("  " & selectedfolder.path & verifyfile.name.ToUpper & " : Moving...")
                                        success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, verifyfile.name)
                                    End If
                                End If

                            Else
                                ' The local copy already matches by time and size, so nothing is
                                ' copied, but in move mode the remote pair is still deleted.
                                Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Exists locally")
                                'do nothing
                                If success And operation = "move" Then
                                    Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Removing...")
                                    success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, datafile.name)
                                    If success Then
                                        Console.WriteLine("  " & selectedfolder.path & verifyfile.name.ToUpper & " : Removing...")
                                        success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, verifyfile.name)
                                    End If
                                End If

                            End If


                            'delete local copies in quarantinepath
                            If success Then
                                ' Quarantine copies are deleted only after success; anything left
                                ' behind is removed with the whole quarantine folder at the end of
                                ' Main.
                                Try
                                    File.Delete(quarantinepath & datafile.name)
                                Catch ex As Exception
                                    success = False
                                End Try
                            End If

                            If success Then
                                Try
                                    File.Delete(quarantinepath & verifyfile.name)
                                Catch ex As Exception
                                    success = False
                                End Try
                            End If


                        End If
                    ElseIf extensioncount = 1 Then
                        'individual verify
                        Console.WriteLine("  " & selectedfolder.path & verifyfile.name.ToUpper & " : ERROR = No file associated")
                    Else
                        'Should only be 1 associated file
                        Console.WriteLine("  " & selectedfolder.path & verifyfile.name.ToUpper & " : ERROR = Multiple files associated")
                    End If

                End If
            Else

                ' Without verify every file is handled on its own and downloaded straight into the
                ' mirror folder, with no hash check.
                datafile = fileitem

                Dim localpathfile As String = localpath & selectedfolder.path & "/" & datafile.name

                If File.Exists(localpathfile) Then
                    Dim currenttime = File.GetLastWriteTime(localpathfile)
                    localtime = New Date(currenttime.Year, currenttime.Month, currenttime.Day, currenttime.Hour, currenttime.Minute, 0)
                    localsize = My.Computer.FileSystem.GetFileInfo(localpathfile).Length
                Else
                    localsize = 0
                End If

                If Not File.Exists(localpathfile) OrElse datafile.datetime > localtime OrElse datafile.size <> localsize Then
                    '   copy files to localpath if file doesn't exist or is newer or size is different
                    '   printpdf

                    Console.Write("  " & selectedfolder.path & datafile.name.ToUpper & " : Transferring ")

                    ' The file is downloaded into the mirror folder for selectedfolder and given
                    ' the remote listing time as its write time.
                    success = DownloadFileSetWriteTime("ftp://" & ipaddress & selectedfolder.path, localpath & selectedfolder.path, datafile)

                    If success Then
                        Console.WriteLine("= COMPLETED")
                    Else
                        Console.WriteLine("= FAILED")
                    End If


                    'print pdf files
                    If success AndAlso printpdf = "true" AndAlso datafile.fileextension = "PDF" Then
                        ' Printing runs only after a successful download.
                        success = PrintPDFFile(selectedfolder.path & datafile.name, localpathfile)
                    End If

                    ' The remote file is deleted only when the download and any printing
                    ' succeeded.
                    If success And operation = "move" Then
                        Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Moving...")
                        success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, datafile.name)
                    End If
                Else
                    ' The matching local copy allows the remote file to be removed in move mode
                    ' without downloading it again.
                    Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Exists locally")
                    'do nothing
                    If success And operation = "move" Then
                        Console.WriteLine("  " & selectedfolder.path & datafile.name.ToUpper & " : Moving...")
                        success = FTP.DeleteFile(username, password, "ftp://" & ipaddress & selectedfolder.path, datafile.name)
                    End If
                End If
            End If

            If Not success Then folderfailed = True

        Next


        ' Here success holds the result of the last file processed, or True when the folder has no
        ' files, because it is reset at the start of each file.
        If success And operation = "move" Then

            If verify Then
                ' Data files without a same-named ".MD5" file were never transferred in verify
                ' mode; they are listed so they are not left on the server unnoticed.
                Dim missingmd5files As New List(Of String)

                For Each itmF As FTP.classfileitem In selectedfolder.contentfiles

                    Dim hasmd5 As Boolean = False

                    ' Lists data files that have no matching MD5 file. Entries collected in
                    ' missingmd5files are only reported.
                    If Not itmF.fileextension.ToUpper = "MD5" Then
                        For Each itmC As FTP.classfileitem In selectedfolder.contentfiles
                            If itmF.filewithoutextension & ".MD5" = itmC.name.ToUpper Then
                                hasmd5 = True
                            End If
                        Next

                        If Not hasmd5 Then
                            missingmd5files.Add(itmF.name)
                        End If
                    End If
                Next

                For Each itm As String In missingmd5files
                    Console.WriteLine("  " & selectedfolder.path & itm.ToUpper & " : ERROR = Missing MD5 file")
                Next
            End If

            'remove current directory, check not root. Need to trim last char of selectedfolder.path for directory as this screws RemoveDirectory call
            If Not selectedfolder.path = "\" And Not selectedfolder.path = remotepath Then
                ' The trailing "/" of the folder path is trimmed before the remote directory is
                ' removed. The configured root and "\" are never removed, so the remote tree
                ' itself stays in place.
                success = FTP.RemoveDirectory(username, password, "ftp://" & ipaddress & selectedfolder.path.TrimEnd("/"c))

                If Not success Then
                    Console.WriteLine("Unable to remove remote directory " & selectedfolder.path.TrimEnd("/"c))
                End If

            End If

        End If

        ' Failures in subfolders or in any earlier file of this folder are kept in folderfailed,
        ' so the folder reports False even when the last step succeeded.
        Return (success And Not folderfailed)

    End Function

    ''' <summary>
    ''' Wraps both paths in FileInfo objects and delegates to the FileInfo overload.
    ''' </summary>
    Private Function testfile(ByRef fileToVerify As String, ByRef filehash As String, ByRef result As String) As enumverifystatus

        Dim newFileToVerify As New FileInfo(fileToVerify)
        Dim newfilehash As New FileInfo(filehash)

        Return (testfile(newFileToVerify, newfilehash, result))
    End Function

    ''' <summary>
    ''' Compares the MD5 digest of fileToVerify with the raw digest stored in filehash. The hash
    ''' file must be exactly 16 bytes of binary digest, not hex text. result receives "pass" or
    ''' "fail", a comma, then the stored and computed hashes or short reasons.
    ''' </summary>
    Private Function testfile(ByRef fileToVerify As FileInfo, ByRef filehash As FileInfo, ByRef result As String) As enumverifystatus

        Dim success As Boolean = True
        Dim fsFileHash As FileStream = Nothing
        ' 16 bytes is the size of an MD5 digest.
        Dim bFileHash(15) As Byte
        Dim bFileToHash(15) As Byte

        Dim status As enumverifystatus = enumverifystatus.good

        Try
            ' The hash file is opened first; the data file is opened and hashed only after the
            ' stored digest has been read.
            fsFileHash = New FileStream(filehash.FullName, FileMode.Open)
        Catch ex As Exception
            success = False
        End Try

        Dim storedhash As String = ""
        Dim computedhash As String = ""

        If success Then
            ' A hash file of any other length, such as 32 hex characters, is treated as unknown
            ' without hashing the data file.
            If fsFileHash.Length = 16 Then
                Try
                    fsFileHash.Read(bFileHash, 0, 16)
                    fsFileHash.Close()

                    Dim md5s As MD5 = MD5.Create
                    fsFileHash = New FileStream(fileToVerify.FullName, FileMode.Open)

                    ' ComputeHash reads the stream to its end and returns a new 16-byte array,
                    ' replacing the buffer declared above.
                    bFileToHash = md5s.ComputeHash(fsFileHash)

                    ' All 16 bytes are compared; a single differing byte marks the file bad.
                    For count As Integer = 0 To 15
                        If Not (bFileToHash(count) = bFileHash(count)) Then
                            status = enumverifystatus.bad
                        End If

                    Next

                    ' Both digests are formatted as hex so they appear in the result text.
                    storedhash = FormatMd5Hash(bFileHash)
                    computedhash = FormatMd5Hash(bFileToHash)

                Catch ex As Exception
                    status = enumverifystatus.unknown
                    storedhash = "unable to access file"
                    computedhash = "checksum not calculated"

                End Try
            Else
                ' Wrong length gives unknown, which callers treat as a failed check.
                status = enumverifystatus.unknown
                storedhash = "incorrect length"
                computedhash = "checksum not calculated"

            End If
            fsFileHash.Close()
        End If

        ' Only good counts as "pass"; both bad and unknown report "fail".
        If status = enumverifystatus.good Then
            result = "pass"
        Else
            result = "fail"
        End If
        ' Example: a mismatch gives "fail,<stored hex>,<computed hex>", which the caller prints in
        ' capitals after "= ".
        result = result & "," & storedhash & "," & computedhash

        Return (status)

    End Function

    ''' <summary>
    ''' Formats a byte array containing an MD5 hash to a string.
    ''' </summary>
    ''' <param name="hash"></param>
    ''' <returns></returns>
    Public Function FormatMd5Hash(ByVal hash As Byte()) As String
        Dim result As New StringBuilder
        Dim idx As Integer = 0
        ' Each byte becomes two lowercase hex digits, so {&HAB, &H01} gives "ab01". At most 16
        ' bytes are written, "..." marks a longer array, and an empty array gives "".
        Do While idx < hash.Length And idx < 16
            result.Append(hash(idx).ToString("x2"))
            idx += 1
        Loop
        If hash.Length > 16 Then result.Append("...")
        Return result.ToString()
    End Function


    ''' <summary>
    ''' Downloads one file into a local folder and sets its last write time to the remote listing
    ''' time, so later runs can compare times. The parameters named remotepath and localpath hide
    ''' the module settings of the same name inside this function.
    ''' </summary>
    Public Function DownloadFileSetWriteTime(remotepath As String, localpath As String, fileitem As FTP.classfileitem) As Boolean
        Dim success As Boolean

        ' A trailing backslash is added so the folder and the file name join into one path.
        If Not localpath.Last = "\" Then localpath = localpath & "\"

        success = FTP.DownloadFile(username, password, remotepath, localpath, fileitem.name)

        If success Then
            Try
                ' Setting the write time can fail after a successful download; the result then
                ' counts as a failure even though the file is present.
                File.SetLastWriteTime(localpath & fileitem.name, fileitem.datetime)
            Catch ex As Exception
                success = False
            End Try
        End If

        Return (success)

    End Function

    ''' <summary>
    ''' Prints a local PDF through the shell "print" verb of its file association, in a hidden
    ''' window. Returns True once the process has started; it does not wait for printing to finish.
    ''' </summary>
    Public Function PrintPDFFile(remotefilename As String, localfilename As String) As Boolean

        Console.WriteLine("  " & remotefilename.ToUpper & " : Printing...")

        Dim StartInfo As New ProcessStartInfo
        ' UseShellExecute is required for Verb to take effect; without it the "print" verb is
        ' ignored.
        StartInfo.UseShellExecute = True
        StartInfo.Verb = "print"
        StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        StartInfo.FileName = localfilename
        Try
            ' Only a failure to start the print process makes this return False.
            Process.Start(StartInfo)
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

End Module
