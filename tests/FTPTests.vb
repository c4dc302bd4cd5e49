''' <summary>
''' Tests the NAV_FTP_Client.FTP class against one FtpServer fixture that all tests share, and which
''' serves a temporary folder. Tests write their input files straight into Server.Folder and read
''' results back from there. xUnit builds a new instance of this class for each test, so each test
''' gets its own random local path and new clients from NewClient, pointed at the fixture's port.
''' Transfers are started and then polled through Completed and WaitUntil, as a late-bound caller
''' would. Whether passive or active mode was used is checked by ServerSaw, which scans only the log
''' lines added after a count taken before the call.
''' </summary>
Public Class FTPTests
    Implements IClassFixture(Of FtpServer)

    ReadOnly Server As FtpServer
    ReadOnly Local As String

    Public Sub New(ByVal Server As FtpServer)
        Me.Server = Server
        ' The local file lies inside the served folder, so the fixture removes it together with
        ' everything else.
        Local = Path.Combine(Server.Folder, Path.GetRandomFileName())
    End Sub

    ''' <summary>
    ''' Password defaults to the fixture's; passing another value makes the login fail, which the
    ''' failure test relies on. Passive is left at the client's default.
    ''' </summary>
    Private Function NewClient(Optional ByVal Password As String = FtpServer.Password) As NAV_FTP_Client.FTP
        NewClient = New NAV_FTP_Client.FTP With {
            .Host = "127.0.0.1", .Port = Server.Port, .Username = FtpServer.Username, .Password = Password}
    End Function

    ' Polls as the caller does, until the condition holds or the seconds run out.
    Private Sub WaitUntil(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer, ByVal Failure As String)
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            ' The condition is checked before the deadline, so a condition that already holds
            ' returns at once; after the deadline the assertion fails the test with the given
            ' message.
            Assert.True(Now < Deadline, Failure)
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Function Completed(ByVal Client As NAV_FTP_Client.FTP) As NAV_FTP_Client.FTP
        WaitUntil(Function() Client.Complete, 30, "The transfer did not complete.")
        Completed = Client
    End Function

    Private Function WriteFile(ByVal Name As String, ByVal Size As Integer) As Byte()
        WriteFile = New Byte(Size - 1) {}
        ' Seeding Random with the size makes the content repeatable, so a given size gives the
        ' same bytes on each run.
        Call New Random(Size).NextBytes(WriteFile)
        ' Creating the parent folder first is needed for the files in the "list" subfolder.
        Directory.CreateDirectory(Path.GetDirectoryName(Name))
        File.WriteAllBytes(Name, WriteFile)
    End Function

    <Fact>
    Public Sub UploadFilePutsTheBytesOnTheServer()
        Dim Data As Byte() = WriteFile(Local, 300000)
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Client.UploadFile("up.bin", Local)
        Completed(Client)
        Assert.Equal("", Client.ErrorTxt)
        ' The client raises its events on the thread pool, so the last progress may come after Complete.
        WaitUntil(Function() Client.Progress = 10000, 5, "Progress did not reach 10000.")
        ' A remote name without a folder lands in the root of the served folder.
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(Server.Folder, "up.bin")))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DownloadFileWritesTheServersBytesInEitherMode(ByVal Passive As Boolean)
        ' Under Mono, an active-mode download that the server ends before the client has taken the
        ' data connection can come back empty. A file larger than the socket buffers avoids that.
        Dim Data As Byte() = WriteFile(Path.Combine(Server.Folder, "down.bin"), 20000000)
        ' The log count taken before the download lets ServerSaw ignore lines from earlier tests.
        Dim Logged As Integer = Server.Log.Count
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Client.Passive = Passive
        Client.DownloadFile("down.bin", Local)
        Completed(Client)
        ' Progress is not checked: an earlier progress event may come after the last and leave it at 0.
        Assert.Equal("", Client.ErrorTxt)
        Assert.Equal(Data, File.ReadAllBytes(Local))
        ServerSaw(If(Passive, "PASV", "PORT"), Logged)
    End Sub

    ' The server logs the command that opened the data connection, but the log may arrive late.
    Private Sub ServerSaw(ByVal Command As String, ByVal Logged As Integer)
        ' Null lines are skipped because the redirected error stream reports its end as a null
        ' line.
        WaitUntil(Function() Server.Log.Skip(Logged).Any(Function(Line) Line IsNot Nothing AndAlso Line.Contains("<- " & Command)),
                  5, "The server saw no " & Command & " command.")
    End Sub

    <Fact>
    Public Sub DeleteFileOnFTPServerRemovesTheFile()
        WriteFile(Path.Combine(Server.Folder, "gone.bin"), 10)
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        ' The returned string starts with the server's 250 reply, so DeleteFileOnFTPServer returns
        ' the reply text.
        Assert.StartsWith("250", Client.DeleteFileOnFTPServer("gone.bin"))
        Assert.False(File.Exists(Path.Combine(Server.Folder, "gone.bin")))
    End Sub

    <Fact>
    Public Sub ListFTPDirectoryCountsTheLinesAndGetDirectoryListIsOneBased()
        WriteFile(Path.Combine(Server.Folder, "list", "a.txt"), 1)
        WriteFile(Path.Combine(Server.Folder, "list", "b.txt"), 2)
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Assert.Equal(2, Client.ListFTPDirectory("list", False))
        ' The test does not assume the order of a plain listing, so both names are sorted before
        ' comparing.
        Assert.Equal({"a.txt", "b.txt"}, {Client.GetDirectoryList(1), Client.GetDirectoryList(2)}.OrderBy(Function(Name) Name))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Client.GetDirectoryList(0))
        Assert.Equal(2, Client.ListFTPDirectory("list", True))
        ' A detailed line is a long listing that starts with "-" for a regular file and ends with
        ' the name.
        Assert.Matches("^-.* a\.txt$", Client.GetDirectoryList(1))
        Assert.Matches("^-.* b\.txt$", Client.GetDirectoryList(2))
        Dim Logged As Integer = Server.Log.Count
        ' Switching to active mode after the passive listings checks that listing also opens its
        ' data connection with PORT.
        Client.Passive = False
        Assert.Equal(2, Client.ListFTPDirectory("list", False))
        ServerSaw("PORT", Logged)
    End Sub

    <Fact>
    Public Sub CancelTransferEndsTheTransferAsCancelled()
        Using Big As New FileStream(Path.Combine(Server.Folder, "big.bin"), FileMode.Create)
            ' SetLength makes a 500000000-byte file without writing its bytes, so the download is
            ' still running when CancelTransfer is called.
            Big.SetLength(500000000)
        End Using
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Client.DownloadFile("big.bin", Local)
        Client.CancelTransfer()
        ' A cancel completes with a fixed, non-empty ErrorTxt rather than an empty one.
        Assert.Equal("NAV FTP Client blev afbrudt af bruger.", Completed(Client).ErrorTxt)
    End Sub

    <Fact>
    Public Sub FailedTransfersCompleteWithTheErrorMessage()
        Dim Client As NAV_FTP_Client.FTP = NewClient("wrong")
        Client.DownloadFile("up.bin", Local)
        ' 530 is the FTP reply for a failed login, and 550 for a file that cannot be found.
        Assert.Contains("530", Completed(Client).ErrorTxt)
        Client = NewClient()
        Client.DownloadFile("missing.bin", Local)
        Assert.Contains("550", Completed(Client).ErrorTxt)
    End Sub
End Class
