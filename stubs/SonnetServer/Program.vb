' Stand-in for the Sonnet dictation server: the command line, SonnetServer <port> <dataFolder>.
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 2 OrElse Not IsNumeric(args(0)) Then
            Console.Error.WriteLine("usage: SonnetServer <port> <dataFolder>")
            Environment.Exit(2)
        End If
        Dim server As New SonnetServer(CInt(args(0)), args(1))
        server.Start()
        Console.WriteLine("Sonnet stand-in listening on http://127.0.0.1:" + args(0) + "/ with data in " + args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
