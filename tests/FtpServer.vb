''' <summary>
''' A real FTP server for the tests: Debian's pyftpdlib on 127.0.0.1, serving a temporary folder.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    Public Const Username As String = "nav"
    Public Const Password As String = "secret"
    Public ReadOnly Port As Integer
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ' The server's debug log, one line a command it received.
    Public ReadOnly Log As New Concurrent.ConcurrentQueue(Of String)
    ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Binding to port 0 lets the system choose a free port, which is read and then released so
        ' that the server can use it.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        ' -w gives the user write permission, needed for upload and delete, and -D turns on the
        ' debug log that the server writes to standard error.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format(
            "-m pyftpdlib -i 127.0.0.1 -p {0} -u {1} -P {2} -d ""{3}"" -w -D", Port, Username, Password, Folder)) With {
            .UseShellExecute = False, .RedirectStandardError = True})
        ' Each stderr line is queued as it arrives on a background thread, which is why Log is a
        ' concurrent queue.
        AddHandler Server.ErrorDataReceived, Sub(sender, e) Log.Enqueue(e.Data)
        Server.BeginErrorReadLine()
        ' Startup is awaited by trying to connect every 100 ms; the first accepted connection ends
        ' the wait, and after 15 seconds the SocketException is rethrown.
        Dim Deadline As Date = Now.AddSeconds(15)
        Do
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As SocketException
                If Now > Deadline Then Throw
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and waited for before the folder and all its contents are deleted.
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
