Imports System.IO
Imports System.Net
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' The instrument's FTP server through the framework's own client, System.Net.FtpWebRequest.
''' </summary>
Module FTP

    ''' <summary>
    ''' Short code naming the backend, printed after the version.
    ''' </summary>
    Public Const ftpBackendCode As String = "FWR"

    ''' <summary>
    ''' Requests share this connection group so CloseFTPSession can close what they kept open.
    ''' </summary>
    Const connectiongroup As String = "FTPInstrSync"

    Dim ftpservicepoint As ServicePoint = Nothing

    Public Enum enumfilecontent
        folder
        fileunknown
    End Enum

    Public Class classfileitem
        Public name As String
        Public datetime As Date
        Public content As enumfilecontent
        Public size As Long
        ''' <summary>The extension upper-cased without its dot, such as "PDF" or "MD5".</summary>
        Public fileextension As String
        ''' <summary>The name without its extension, upper-cased.</summary>
        Public filewithoutextension As String

        Public Sub New(name As String, datetime As Date, content As enumfilecontent, size As Long)
            Me.name = name
            Me.datetime = datetime
            Me.content = content
            Me.size = size
            fileextension = Path.GetExtension(name).TrimStart("."c).ToUpper
            filewithoutextension = Path.GetFileNameWithoutExtension(name).ToUpper
        End Sub
    End Class

    ''' <summary>
    ''' A remote folder; its path starts and ends with "/".
    ''' </summary>
    Public Class classfolderitem
        Public path As String = "/"
        Public contentfolders As New List(Of classfolderitem)
        Public contentfiles As New List(Of classfileitem)

        Public Sub New()
        End Sub

        Public Sub New(path As String)
            Me.path = path
        End Sub

        Public Sub New(name As String, datetime As Date, parentpath As String)
            path = parentpath & name & "/"
        End Sub
    End Class

    ''' <summary>
    ''' True when the framework serves ftp:// requests.
    ''' </summary>
    Public ReadOnly Property ftpBackendThere As Boolean
        Get
            Try
                Return (TypeOf WebRequest.Create("ftp://localhost/") Is FtpWebRequest)
            Catch ex As Exception
                Return (False)
            End Try
        End Get
    End Property

    Private Function createrequest(username As String, password As String, url As String, method As String) As FtpWebRequest
        Dim request As FtpWebRequest = WebRequest.Create(url)
        request.Method = method
        request.Credentials = New NetworkCredential(username, password)
        request.UseBinary = True
        request.KeepAlive = True
        request.ConnectionGroupName = connectiongroup
        ftpservicepoint = request.ServicePoint
        Return (request)
    End Function

    ''' <summary>
    ''' Runs a request and hands its response to readresponse, where given; False when the server
    ''' refuses it or the response cannot be read.
    ''' </summary>
    Private Function runrequest(username As String, password As String, url As String, method As String, Optional readresponse As Action(Of WebResponse) = Nothing) As Boolean
        Try
            Using response = createrequest(username, password, url, method).GetResponse()
                If readresponse IsNot Nothing Then readresponse(response)
            End Using
        Catch ex As Exception
            Return (False)
        End Try
        Return (True)
    End Function

    ''' <summary>
    ''' Lists "ftp://" &amp; ipaddress &amp; path into listing; False when the request fails.
    ''' </summary>
    Public Function GetContentsListing(username As String, password As String, path As String, ipaddress As String, listing As List(Of classfileitem)) As Boolean
        Return (runrequest(username, password, "ftp://" & ipaddress & path, WebRequestMethods.Ftp.ListDirectoryDetails,
                           Sub(response)
                               Using reader As New StreamReader(response.GetResponseStream())
                                   Do
                                       Dim line As String = reader.ReadLine()
                                       If line Is Nothing Then Exit Do
                                       Dim item As classfileitem = parselistingline(line, Now)
                                       If item IsNot Nothing Then listing.Add(item)
                                   Loop
                               End Using
                           End Sub))
    End Function

    ''' <summary>
    ''' Parses one Unix-style listing line, such as "drwxr-xr-x 2 owner group 4096 Dec 16 03:25 name";
    ''' the time is "Mon dd HH:mm" within the last year, else "Mon dd  yyyy". Nothing for other lines.
    ''' </summary>
    Friend Function parselistingline(line As String, today As Date) As classfileitem
        Dim found As Match = Regex.Match(line, "^(\S)\S*\s+\d+\s+\S+\s+\S+\s+(\d+)\s+(\w{3}\s+\d{1,2})\s+(\d{1,2}:\d{2}|\d{4})\s(.+)$")
        If Not found.Success Then Return (Nothing)

        Dim datetime As Date
        Dim day As String = Regex.Replace(found.Groups(3).Value, "\s+", " ")
        If found.Groups(4).Value.Contains(":") Then
            datetime = Date.ParseExact(day & " " & today.Year & " " & found.Groups(4).Value, "MMM d yyyy H:mm", CultureInfo.InvariantCulture)
            If datetime > today Then datetime = datetime.AddYears(-1)
        Else
            datetime = Date.ParseExact(day & " " & found.Groups(4).Value, "MMM d yyyy", CultureInfo.InvariantCulture)
        End If

        Dim content As enumfilecontent = enumfilecontent.fileunknown
        If found.Groups(1).Value = "d" Then content = enumfilecontent.folder

        Return (New classfileitem(found.Groups(5).Value, datetime, content, CLng(found.Groups(2).Value)))
    End Function

    ''' <summary>
    ''' Downloads remotepath &amp; filename into localpath &amp; filename in binary.
    ''' </summary>
    Public Function DownloadFile(username As String, password As String, remotepath As String, localpath As String, filename As String) As Boolean
        Return (runrequest(username, password, remotepath & filename, WebRequestMethods.Ftp.DownloadFile,
                           Sub(response)
                               Using localfile As New FileStream(localpath & filename, FileMode.Create)
                                   response.GetResponseStream().CopyTo(localfile)
                               End Using
                           End Sub))
    End Function

    Public Function DeleteFile(username As String, password As String, remotepath As String, filename As String) As Boolean
        Return (runrequest(username, password, remotepath & filename, WebRequestMethods.Ftp.DeleteFile))
    End Function

    Public Function RemoveDirectory(username As String, password As String, remotepath As String) As Boolean
        Return (runrequest(username, password, remotepath, WebRequestMethods.Ftp.RemoveDirectory))
    End Function

    ''' <summary>
    ''' Closes the connection kept open between requests.
    ''' </summary>
    Public Sub CloseFTPSession()
        If ftpservicepoint IsNot Nothing Then ftpservicepoint.CloseConnectionGroup(connectiongroup)
    End Sub

End Module
