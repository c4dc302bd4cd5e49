''' <summary>
''' Plays the part of the ERP client that loads the library through COM: it creates the class by
''' its ProgId and drives it late-bound.
''' </summary>
Module Program

    Const Usage As String = "Usage: NavCaller <host> <port> <user> <password> <passive true|false> <upload|download|delete|list|details> <ftppath> [<localfile>]"

    Sub Main(ByVal args As String())
        ' Seven arguments are enough for delete, list and details, but upload and download also
        ' need the local file as the eighth, so "upload" with only seven arguments prints the
        ' usage and stops.
        If args.Length < 7 OrElse (args.Length < 8 AndAlso (args(5) = "upload" OrElse args(5) = "download")) Then
            Console.WriteLine(Usage)
            Exit Sub
        End If
        ' The client is created by ProgId and held as Object, so every member used below is bound
        ' late, at run time.
        Dim Client As Object = CreateObject("NAV_FTP_Client.FTP")
        Client.Host = args(0)
        Client.Port = CInt(args(1))
        Client.Username = args(2)
        Client.Password = args(3)
        Client.Passive = CBool(args(4))
        Select Case args(5)
            Case "upload", "download"
                ' Ctrl+C becomes a cancel request: setting e.Cancel keeps the process running, so
                ' the loop below still sees Complete and prints the error text.
                AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                       e.Cancel = True
                                                       Client.CancelTransfer()
                                                   End Sub
                If args(5) = "upload" Then Client.UploadFile(args(6), args(7)) Else Client.DownloadFile(args(6), args(7))
                ' The transfer call is not waited on; instead Complete is polled every 100 ms, and
                ' Progress is printed on each pass.
                Do Until Client.Complete
                    Console.WriteLine("Progress: " & Client.Progress)
                    Threading.Thread.Sleep(100)
                Loop
                ' An empty ErrorTxt counts as success; otherwise the error text itself is printed.
                Console.WriteLine(If(Client.ErrorTxt = "", "The transfer completed.", Client.ErrorTxt))
            Case "delete"
                Console.WriteLine(Client.DeleteFileOnFTPServer(args(6)))
            Case "list", "details"
                ' The second argument is True only for "details". The returned count bounds the
                ' 1-based index passed to GetDirectoryList, so a count of 0 prints 0 and no names.
                Dim Count As Integer = Client.ListFTPDirectory(args(6), args(5) = "details")
                Console.WriteLine(Count)
                For Index As Integer = 1 To Count
                    Console.WriteLine(Client.GetDirectoryList(Index))
                Next
            Case Else
                Console.WriteLine(Usage)
        End Select
    End Sub

End Module
