' Stand-in for the Sonnet dictation server: answers the /spsedictation/ servlets on 127.0.0.1 and
' keeps its users, settings and received dictations as plain files in a data folder.
Public Class SonnetServer

    Private Const ERROR_EYECATCHER As String = "<!error>"
    Private Const INVALID_LOGIN As String = "Invalid user ID or password."
    Private listener As HttpListener
    Private dataFolder As String
    Private fileLock As New Object()

    Public Sub New(ByVal port As Integer, ByVal dataFolder As String)
        Me.dataFolder = dataFolder
        listener = New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" + CStr(port) + "/")
        listener.Prefixes.Add("http://localhost:" + CStr(port) + "/")
    End Sub

    Public Sub Start()
        listener.Start()
        listener.BeginGetContext(AddressOf accept, Nothing)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    ' Each request is served on the thread that accepts it, after the next accept is queued. No
    ' thread waits on the listener, so none is left behind when it is closed.
    Private Sub accept(ByVal result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = listener.EndGetContext(result)
            listener.BeginGetContext(AddressOf accept, Nothing)
        Catch ex As Exception
            Return
        End Try
        serve(context)
    End Sub

    Private Sub serve(ByVal context As HttpListenerContext)
        Dim status As Integer = 200
        Dim body As String
        Try
            body = answer(context.Request)
            If body Is Nothing Then
                status = 404
                body = "<html><body>Not found</body></html>"
            End If
        Catch ex As Exception
            status = 500
            body = "<html><body>" + WebUtility.HtmlEncode(ex.Message) + "</body></html>"
        End Try
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = "text/html; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
            context.Response.Abort()
        End Try
    End Sub

    ' The page for a request, or Nothing for an unknown path.
    Private Function answer(ByVal request As HttpListenerRequest) As String
        Dim rawQuery As String = ""
        Dim q As Integer = request.RawUrl.IndexOf("?")
        If q >= 0 Then rawQuery = request.RawUrl.Substring(q + 1)
        Dim args As Dictionary(Of String, String) = parseQuery(rawQuery)

        Select Case request.Url.AbsolutePath
            Case "/spsedictation/LoginServlet"
                If findUser(args("userid"), args("pwd")) Is Nothing Then Return errorPage(INVALID_LOGIN)
                Return page("Welcome.")
            Case "/spsedictation/CreateDictationServlet"
                Return createDictation(request, args)
            Case "/spsedictation/GetSystemSettingsServlet"
                If findUser(args("userid"), args("pwd")) Is Nothing Then Return errorPage(INVALID_LOGIN)
                Dim name As String = args("file").ToLower()
                If name <> "worktype.ini" And name <> "priority.ini" Then Return errorPage("No " + args("file") + " on this server.")
                If Not File.Exists(Path.Combine(dataFolder, name)) Then Return errorPage("No " + name + " on this server.")
                Return File.ReadAllText(Path.Combine(dataFolder, name))
            Case "/spsedictation/CreatePortnexusUserServlet"
                Return createUser(args("useridNew"), args("ln"))
            Case "/spsedictation/FindDictationsHTMLServlet"
                Return findDictations(rawQuery)
        End Select
        Return Nothing
    End Function

    ' Splits on "&" and the first "=", decoding "+" and %xx; a missing key reads as "".
    Private Function parseQuery(ByVal rawQuery As String) As Dictionary(Of String, String)
        Dim args As New Dictionary(Of String, String)
        For Each key As String In New String() {"userid", "pwd", "filename", "workType", "descr", "priority", "length", "fileSize", "patientID", "file", "useridNew", "ln"}
            args(key) = ""
        Next
        For Each pair As String In rawQuery.Split("&"c)
            Dim eq As Integer = pair.IndexOf("=")
            If eq > 0 Then args(unescape(pair.Substring(0, eq))) = unescape(pair.Substring(eq + 1))
        Next
        Return args
    End Function

    Private Function unescape(ByVal aString As String) As String
        Return Uri.UnescapeDataString(aString.Replace("+", " "))
    End Function

    Private Function page(ByVal text As String) As String
        Return "<html><body>" + text + "</body></html>"
    End Function

    Private Function errorPage(ByVal message As String) As String
        Return page(ERROR_EYECATCHER + message.Replace("<", "("))
    End Function

    ' Each user is {userid, password, name}.
    Private Function readUsers() As List(Of String())
        Dim users As New List(Of String())
        Dim usersFile As String = Path.Combine(dataFolder, "users.txt")
        If File.Exists(usersFile) Then
            For Each line As String In File.ReadAllLines(usersFile)
                Dim fields As String() = line.Split(New Char() {";"c}, 3)
                ReDim Preserve fields(2)
                If fields(0) <> "" Then users.Add(fields)
            Next
        End If
        Return users
    End Function

    Private Function findUser(ByVal userid As String, ByVal pwd As String) As String()
        For Each user As String() In readUsers()
            If user(0) = userid And user(1) = pwd Then Return user
        Next
        Return Nothing
    End Function

    Private Function createUser(ByVal userid As String, ByVal name As String) As String
        If userid = "" Then Return errorPage("A user ID is required.")
        If userid.IndexOfAny((";/\" + vbTab + vbCrLf).ToCharArray()) >= 0 Or userid.StartsWith(".") Then
            Return errorPage("The user ID " + userid + " is not allowed.")
        End If
        SyncLock fileLock
            For Each user As String() In readUsers()
                If user(0) = userid Then Return errorPage("The user " + userid + " already exists.")
            Next
            Dim usersFile As String = Path.Combine(dataFolder, "users.txt")
            Dim separator As String = ""
            If File.Exists(usersFile) AndAlso Not File.ReadAllText(usersFile).EndsWith(vbLf) Then separator = vbLf
            File.AppendAllText(usersFile, separator + userid + ";;" + safe(name) + vbLf)
        End SyncLock
        Return page("User " + WebUtility.HtmlEncode(userid) + " created.")
    End Function

    Private Function createDictation(ByVal request As HttpListenerRequest, ByVal args As Dictionary(Of String, String)) As String
        If findUser(args("userid"), args("pwd")) Is Nothing Then Return errorPage(INVALID_LOGIN)
        Dim filename As String = Path.GetFileName(args("filename").Replace("\", "/"))
        If filename = "" Or filename = "." Or filename = ".." Then Return errorPage("A file name is required.")
        Dim folder As String = Path.Combine(Path.Combine(dataFolder, "dictations"), args("userid"))
        Directory.CreateDirectory(folder)
        Using aFile As FileStream = File.Create(Path.Combine(folder, filename))
            request.InputStream.CopyTo(aFile)
        End Using
        Dim details As String() = {args("userid"), filename, args("workType"), args("descr"), args("priority"), args("length"), args("fileSize"), args("patientID"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), "Received"}
        For i As Integer = 0 To details.Length - 1
            details(i) = safe(details(i))
        Next
        SyncLock fileLock
            File.AppendAllText(Path.Combine(dataFolder, "dictations.txt"), String.Join(vbTab, details) + vbLf)
        End SyncLock
        Return page("Dictation " + WebUtility.HtmlEncode(filename) + " received.")
    End Function

    ' A value made safe for one field of a tab-separated line (or the last field of users.txt).
    Private Function safe(ByVal aString As String) As String
        Return aString.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ' userid and pwd come through SonnetURLEncrypter.encrypt and are not URL-encoded, so they are
    ' compared raw, as whole "&"-separated parameters (an encoded value may itself hold "&" or "=").
    ' The caller's Uri class may still have escaped some characters ("{" as %7B), so the query with
    ' %xx undone is tried as well.
    Private Function findDictations(ByVal rawQuery As String) As String
        Dim found As String() = Nothing
        For Each query As String In New String() {"&" + rawQuery + "&", "&" + Uri.UnescapeDataString(rawQuery) + "&"}
            For Each user As String() In readUsers()
                If found Is Nothing AndAlso query.Contains("&userid=" + encrypt(user(0)) + "&") AndAlso query.Contains("&pwd=" + encrypt(user(1)) + "&") Then found = user
            Next
        Next
        If found Is Nothing Then Return errorPage(INVALID_LOGIN)

        Dim html As New StringBuilder()
        html.Append("<html><body><h3>Dictations of " + WebUtility.HtmlEncode(found(2)) + "</h3><table border=""1"">")
        html.Append("<tr><th>File</th><th>Work type</th><th>Priority</th><th>Length</th><th>Status</th></tr>")
        Dim dictationsFile As String = Path.Combine(dataFolder, "dictations.txt")
        If File.Exists(dictationsFile) Then
            For Each line As String In File.ReadAllLines(dictationsFile)
                Dim fields As String() = line.Split(vbTab)
                If fields.Length >= 10 AndAlso fields(0) = found(0) Then
                    html.Append("<tr>")
                    For Each i As Integer In New Integer() {1, 2, 4, 5, 9}
                        html.Append("<td>" + WebUtility.HtmlEncode(fields(i)) + "</td>")
                    Next
                    html.Append("</tr>")
                End If
            Next
        End If
        Return html.Append("</table></body></html>").ToString()
    End Function

    ' An empty string encrypts to Nothing; here it stays "".
    Private Function encrypt(ByVal aString As String) As String
        If aString = "" Then Return ""
        Return SonnetURLEncrypter.encrypt(aString)
    End Function

End Class
