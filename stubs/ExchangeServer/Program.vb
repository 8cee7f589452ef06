' Starts the stand-in Exchange server: ExchangeServer.exe <mailboxes file> <prefix>
Module Program
    Sub Main(ByVal args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: ExchangeServer.exe <mailboxes file> <prefix>")
            Environment.Exit(2)
        End If
        Dim server As New EwsServer(args(0), args(1))
        server.Start()
        Console.WriteLine("Listening on " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
