' Stand-in for tmail.exe, Pocket Outlook's mail program. "tmail -ATTACH <path>" (maybe also -TO,
' -SUBJECT, -BODY with a value each) copies the attachment into the outbox folder named by
' TMAIL_OUTBOX, or else the folder "outbox" beside tmail.exe.
Module tmail

    Function Main(ByVal args As String()) As Integer
        Dim attachment As String = ""
        For i As Integer = 0 To args.Length - 2
            If args(i).ToUpper() = "-ATTACH" Then attachment = args(i + 1).Replace("\", "/")
        Next
        If attachment = "" OrElse Not File.Exists(attachment) Then
            Console.Error.WriteLine("tmail: attachment not found: " + attachment)
            Return 1
        End If

        Dim outbox As String = Environment.GetEnvironmentVariable("TMAIL_OUTBOX")
        If outbox = "" Then outbox = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "outbox")
        Directory.CreateDirectory(outbox)
        File.Copy(attachment, Path.Combine(outbox, Path.GetFileName(attachment)), True)
        Return 0
    End Function

End Module
