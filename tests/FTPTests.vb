Public Class FTPTests
    Implements IClassFixture(Of FtpServer)

    ReadOnly Server As FtpServer
    ReadOnly Local As String

    Public Sub New(ByVal Server As FtpServer)
        Me.Server = Server
        Local = Path.Combine(Server.Folder, Path.GetRandomFileName())
    End Sub

    Private Function NewClient(Optional ByVal Password As String = FtpServer.Password) As NAV_FTP_Client.FTP
        NewClient = New NAV_FTP_Client.FTP With {
            .Host = "127.0.0.1", .Port = Server.Port, .Username = FtpServer.Username, .Password = Password}
    End Function

    ' Polls Complete as the caller does, for at most 30 seconds.
    Private Function Completed(ByVal Client As NAV_FTP_Client.FTP) As NAV_FTP_Client.FTP
        Dim Deadline As Date = Now.AddSeconds(30)
        Do Until Client.Complete
            Assert.True(Now < Deadline, "The transfer did not complete.")
            Threading.Thread.Sleep(50)
        Loop
        Completed = Client
    End Function

    Private Function WriteFile(ByVal Name As String, ByVal Size As Integer) As Byte()
        WriteFile = New Byte(Size - 1) {}
        Call New Random(Size).NextBytes(WriteFile)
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
        Assert.Equal(10000, Client.Progress)
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(Server.Folder, "up.bin")))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DownloadFileWritesTheServersBytesInEitherMode(ByVal Passive As Boolean)
        Dim Data As Byte() = WriteFile(Path.Combine(Server.Folder, "down.bin"), 200000)
        Dim Logged As Integer = Server.Log.Count
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Client.Passive = Passive
        Client.DownloadFile("down.bin", Local)
        Completed(Client)
        Assert.Equal("", Client.ErrorTxt)
        Assert.Equal(10000, Client.Progress)
        Assert.Equal(Data, File.ReadAllBytes(Local))
        ServerSaw(If(Passive, "PASV", "PORT"), Logged)
    End Sub

    ' The server logs the command that opened the data connection, but the log may arrive late.
    Private Sub ServerSaw(ByVal Command As String, ByVal Logged As Integer)
        Dim Deadline As Date = Now.AddSeconds(5)
        Do Until Server.Log.Skip(Logged).Any(Function(Line) Line IsNot Nothing AndAlso Line.Contains("<- " & Command))
            Assert.True(Now < Deadline, "The server saw no " & Command & " command.")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub DeleteFileOnFTPServerRemovesTheFile()
        WriteFile(Path.Combine(Server.Folder, "gone.bin"), 10)
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Assert.StartsWith("250", Client.DeleteFileOnFTPServer("gone.bin"))
        Assert.False(File.Exists(Path.Combine(Server.Folder, "gone.bin")))
    End Sub

    <Fact>
    Public Sub ListFTPDirectoryCountsTheLinesAndGetDirectoryListIsOneBased()
        WriteFile(Path.Combine(Server.Folder, "list", "a.txt"), 1)
        WriteFile(Path.Combine(Server.Folder, "list", "b.txt"), 2)
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Assert.Equal(2, Client.ListFTPDirectory("list", False))
        Assert.Equal({"a.txt", "b.txt"}, {Client.GetDirectoryList(1), Client.GetDirectoryList(2)}.OrderBy(Function(Name) Name))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Client.GetDirectoryList(0))
        Assert.Equal(2, Client.ListFTPDirectory("list", True))
        Assert.Matches("^-.* a\.txt$", Client.GetDirectoryList(1))
        Assert.Matches("^-.* b\.txt$", Client.GetDirectoryList(2))
        Dim Logged As Integer = Server.Log.Count
        Client.Passive = False
        Assert.Equal(2, Client.ListFTPDirectory("list", False))
        ServerSaw("PORT", Logged)
    End Sub

    <Fact>
    Public Sub CancelTransferEndsTheTransferAsCancelled()
        Using Big As New FileStream(Path.Combine(Server.Folder, "big.bin"), FileMode.Create)
            Big.SetLength(500000000)
        End Using
        Dim Client As NAV_FTP_Client.FTP = NewClient()
        Client.DownloadFile("big.bin", Local)
        Client.CancelTransfer()
        Assert.Equal("NAV FTP Client blev afbrudt af bruger.", Completed(Client).ErrorTxt)
    End Sub

    <Fact>
    Public Sub FailedTransfersCompleteWithTheErrorMessage()
        Dim Client As NAV_FTP_Client.FTP = NewClient("wrong")
        Client.DownloadFile("up.bin", Local)
        Assert.Contains("530", Completed(Client).ErrorTxt)
        Client = NewClient()
        Client.DownloadFile("missing.bin", Local)
        Assert.Contains("550", Completed(Client).ErrorTxt)
    End Sub
End Class
