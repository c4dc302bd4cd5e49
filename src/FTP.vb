' Wraps a WebClient subclass and FtpWebRequest in a COM-visible class that uploads, downloads,
' deletes and lists files on one FTP server. Each operation copies the credential, port and
' passive settings into its own request and builds the address with BuildServerUri. Uploads and
' downloads run asynchronously: starting one resets Progress, Complete and ErrorTxt, the client's
' events update them, and the caller polls Complete and then reads ErrorTxt. A listing fills a
' shared list that GetDirectoryList then reads by one-based index.
Imports System.Net
Imports System.IO
Imports System.Diagnostics

<ComClass(FTP.ClassId, FTP.InterfaceId, FTP.EventsId)> _
Public Class FTP

    ''' <summary>
    ''' GUIDs the ComClass attribute uses to identify the class, its interface and its events
    ''' interface to COM; changing them changes what COM callers bind to.
    ''' </summary>
    Public Const ClassId As String = "4788FBC2-6E98-4717-BEA5-15D2EBC76398"
    Public Const InterfaceId As String = "FBA96ECE-15F7-4630-8359-B067F028FE10"
    Public Const EventsId As String = "D6D6304D-C1EA-4211-A472-9B26D72BAB6A"

    ''' <summary>
    ''' One client serves every transfer, with its handlers attached once in New; a WebClient runs
    ''' one asynchronous operation at a time, so start the next transfer only after Complete is
    ''' true.
    ''' </summary>
    Dim client As New MyWebClient
    Dim _Username As String = ""
    Dim _Password As String = ""
    Dim _Host As String = ""
    Dim _Port As Integer = 21
    Dim _Passive As Boolean = True
    ''' <summary>
    ''' Progress is kept in hundredths of a percent, from 0 to 10000, so 4500 means 45 percent.
    ''' </summary>
    Dim _Progress As Integer
    Dim _Complete As Boolean
    Dim _ErrorTxt As String = ""

    Dim Files As New List(Of String)

    Public Sub New()
        AddHandler client.UploadProgressChanged, AddressOf UploadProgress
        AddHandler client.DownloadProgressChanged, AddressOf DownloadProgress
        AddHandler client.UploadFileCompleted, AddressOf UploadComplete
        AddHandler client.DownloadFileCompleted, AddressOf DownloadComplete
    End Sub

    Public Property Username() As String
        Get
            Username = _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Password = _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property
    Public Property Host() As String
        Get
            Host = _Host
        End Get
        Set(ByVal Value As String)
            _Host = Value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Port = _Port
        End Get
        Set(ByVal Value As Integer)
            _Port = Value
        End Set
    End Property
    Public Property Passive() As Boolean
        Get
            Passive = _Passive
        End Get
        Set(ByVal Value As Boolean)
            _Passive = Value
        End Set
    End Property
    Public ReadOnly Property Progress() As Integer
        Get
            Progress = _Progress
        End Get
    End Property
    Public ReadOnly Property Complete() As Boolean
        Get
            Complete = _Complete
        End Get
    End Property
    Public ReadOnly Property ErrorTxt() As String
        Get
            ErrorTxt = _ErrorTxt
        End Get
    End Property

    Private Function BuildServerUri(ByVal [Path] As String) As Uri
        Return New Uri(String.Format("ftp://{0}:{1}/{2}", Host, Port, [Path]))
    End Function

    Sub UploadFile(ByVal ftppath As String, ByVal localfile As String)
        client.Credentials = New NetworkCredential(Username, Password)
        client.Proxy = Nothing
        client.UsePassive = Passive
        ' Reset the polled state first so the caller never sees the previous transfer's result;
        ' the call returns at once and the completion handler later sets Complete.
        _Progress = 0
        _Complete = False
        _ErrorTxt = ""
        client.UploadFileAsync(BuildServerUri(ftppath), localfile)
    End Sub
    Sub DownloadFile(ByVal ftppath As String, ByVal localfile As String)
        client.Credentials = New NetworkCredential(Username, Password)
        client.Proxy = Nothing
        client.UsePassive = Passive
        _Progress = 0

        _Complete = False
        _ErrorTxt = ""
        client.DownloadFileAsync(BuildServerUri(ftppath), localfile)
    End Sub
    Sub CancelTransfer()
        ' The completion handler then sees Cancelled and stores the cancellation message with
        ' Complete set.
        client.CancelAsync()
    End Sub
    Private Sub UploadProgress(ByVal sender As Object, ByVal e As UploadProgressChangedEventArgs)
        Dim ReportProgress As Integer
        ' The upload percentage is doubled before scaling, so 25 percent gives 5000 and 50 percent
        ' or more is clamped to 10000.
        ReportProgress = e.ProgressPercentage * 200
        If ReportProgress > 10000 Then ReportProgress = 10000
        _Progress = ReportProgress
    End Sub
    Private Sub DownloadProgress(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Dim ReportProgress As Integer
        ' Example: 37 percent gives 3700, and the clamp keeps the value at most 10000.
        ReportProgress = e.ProgressPercentage * 100
        If ReportProgress > 10000 Then ReportProgress = 10000
        _Progress = ReportProgress
    End Sub
    Private Sub UploadComplete(ByVal sender As Object, ByVal e As UploadFileCompletedEventArgs)
        ' Cancellation is tested before Error so a cancelled transfer reports the fixed message.
        ' Every branch sets ErrorTxt before Complete, so a caller that sees Complete true can
        ' already read the final ErrorTxt, which is empty on success.
        If e.Cancelled = True Then
            _ErrorTxt = "NAV FTP Client blev afbrudt af bruger."
            _Complete = True
            Exit Sub
        End If

        If Not e.Error Is Nothing Then
            _ErrorTxt = e.Error.Message
            _Complete = True
            Exit Sub
        End If

        _ErrorTxt = ""
        _Complete = True
    End Sub
    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Cancelled = True Then
            _ErrorTxt = "NAV FTP Client blev afbrudt af bruger."
            _Complete = True
            Exit Sub
        End If

        If Not e.Error Is Nothing Then
            _ErrorTxt = e.Error.Message
            _Complete = True
            Exit Sub
        End If
        _ErrorTxt = ""
        _Complete = True
    End Sub

    ''' <summary>
    ''' Runs synchronously: GetResponse throws a WebException when the server refuses, so a failed
    ''' delete surfaces as an exception rather than as a returned status.
    ''' </summary>
    Function DeleteFileOnFTPServer(ByVal ftpPath As String) As String
        'Create FTPWebRequest object providing the target file or location to delete'
        Dim request As FtpWebRequest = FtpWebRequest.Create(BuildServerUri(ftpPath))

        'Set the login credentials providing the username and Password to validate against the FTP server'
        request.Credentials = New NetworkCredential(Username, Password)
        request.Proxy = Nothing
        request.UsePassive = Passive

        'Set the command method to delete (note that this is from System.Net.WebRequestMethods.Ftp'
        request.Method = WebRequestMethods.Ftp.DeleteFile

        'Perform the delete action and output the response, showing the status code and description from the FTP server'
        Dim response As FtpWebResponse = request.GetResponse()

        Debug.WriteLine("Delete status: " & response.StatusDescription)
        response.Close()
        DeleteFileOnFTPServer = response.StatusDescription
    End Function

    Function ListFTPDirectory(ByVal ftpPath As String, ByVal details As Boolean) As Integer

        'Create a web request to the path and cast it as an FTP request
        Dim request As FtpWebRequest = CType(WebRequest.Create(BuildServerUri(ftpPath)), FtpWebRequest)
        request.Credentials = New NetworkCredential(Username, Password)
        request.Proxy = Nothing
        request.UsePassive = Passive


        ' Details requests the server's long listing, one line per entry in the server's own
        ' format; otherwise only names come back.
        If (details) Then
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
        Else
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory
        End If


        'Get the response as FTP and grab the stream and reader
        Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
        Dim responseStream As Stream = response.GetResponseStream()
        Dim reader As New StreamReader(responseStream)

        ' Clearing first means the list holds only this listing; if reading fails partway, it
        ' keeps the lines read so far and the exception propagates.
        Files.Clear()
        Try
            Do While reader.EndOfStream <> True
                Files.Add(reader.ReadLine)
            Loop
        Finally
            'cleanup
            reader.Close()
            responseStream.Close()
            response.Close()
        End Try


        ' The count gives the caller the valid range for GetDirectoryList, 1 to Count.
        Return Files.Count

    End Function
    Function GetDirectoryList(ByVal index As Integer) As String
        ' The index is one-based: 1 returns the first line, and 0 or any value above Count throws
        ' ArgumentOutOfRangeException.
        GetDirectoryList = Files(index - 1)
    End Function

End Class
