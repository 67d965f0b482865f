''' <summary>
''' Login, sending through the queue, job status and Portnexus users, against the Sonnet
''' server stand-in on 127.0.0.1, through TapeGUI and SendQueue as the window joins them.
''' </summary>
Public Class SonnetTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new instance, and so its own data folder, program folder, port and server.
    ''' </summary>
    Private dataFolder As String = newAppFolder()
    Private appPath As String = newAppFolder()
    Private port As Integer = freePort()
    Private server As New Sonnet.SonnetServer(port, dataFolder)
    Private aForm As RecorderForm
    Private gui As TapeGUI

    Public Sub New()
        ' The server's folder gets one user and the worktype and priority files that a successful
        ' login downloads.
        File.WriteAllText(Path.Combine(dataFolder, "users.txt"), "doctor;secret1;Doctor" & vbLf)
        File.WriteAllText(Path.Combine(dataFolder, "worktype.ini"), "WorkType0=Cardiology" & vbLf & "WorkType1=Surgery" & vbLf)
        File.WriteAllText(Path.Combine(dataFolder, "priority.ini"), "priority0=Urgent" & vbLf)
        ' The server is started before the form opens, and Dispose closes the form before it stops
        ' the server.
        server.Start()
        aForm = openRecorder(appPath)
        gui = tapeGUIOf(aForm)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        aForm.Close()
        server.Stop()
    End Sub

    Private Shared Function freePort() As Integer
        ' Port 0 lets the system pick an unused port; the listener is stopped at once, so the port
        ' is free but nothing listens on it.
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        freePort = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Points the settings at the server as a successful login does, records a dictation with its
    ''' fields and hands it to the send queue.
    ''' </summary>
    Private Function sendNewDictation(ByVal serverPort As Integer) As String
        ' The settings are set directly, so a send needs no login first.
        aForm.getIniFile.sonnetServer = "127.0.0.1"
        aForm.getIniFile.sonnetPort = serverPort
        aForm.getIniFile.sonnetUserid = "doctor"
        aForm.getIniFile.sonnetPassword = "secret1"
        recordNew(aForm, 2500)
        aForm.getComboWorkType.Text = "Surgery"
        aForm.getComboPatientID.Text = "P9"
        aForm.getComboPriority.SelectedIndex = 0
        ' newAppFolder creates the audio folder empty, so the new recording is its only file.
        Dim dictation As String = Directory.GetFiles(Path.Combine(appPath, "audio"))(0)
        ' sendToSonnet only queues the dictation; the transfer runs on the queue's thread, which
        ' is why tests wait with waitFor.
        Assert.True(gui.sendToSonnet())
        Return dictation
    End Function

    ''' <summary>
    ''' Lets the send queue's thread work until the condition holds, for 25 seconds at most.
    ''' </summary>
    Private Sub waitFor(ByVal condition As Func(Of Boolean))
        ' 250 rounds of 100 ms make the 25 seconds; a timeout returns quietly and leaves the
        ' failure to the asserts that follow.
        Dim waited As Integer = 0
        While Not condition() And waited < 250
            pump(100)
            waited = waited + 1
        End While
    End Sub

    Private Function serverMessage() As String
        ' The error message comes back as a pointer to a UTF-16 string.
        Return Runtime.InteropServices.Marshal.PtrToStringUni(TapeGUI.getErrorMessage())
    End Function

    <Fact>
    Public Sub loginFetchesTheSettingsOrFailsWithTheServersMessage()
        ' The closer dismisses the message boxes that both logins show; two are closed by the end.
        Using closer As New DialogCloser
            Assert.False(gui.isLoginSuccessful("127.0.0.1", CStr(port), "doctor", "wrong"))
            Assert.Equal("Invalid user ID or password.", serverMessage())
            ' A failed login downloads no settings files.
            Assert.False(File.Exists(Path.Combine(appPath, "worktype.ini")))

            Assert.True(gui.isLoginSuccessful("127.0.0.1", CStr(port), "doctor", "secret1"))
            Assert.Equal(2, closer.closed)
        End Using
        Assert.True(File.Exists(Path.Combine(appPath, "priority.ini")))
        ' The downloaded side files count from zero, so Cardiology is at index 0.
        Assert.Equal(New String() {"Cardiology", "Surgery", ""}, aForm.getIniFile.workType.Take(3).ToArray())
        Assert.Equal("Urgent", aForm.getIniFile.priorities(0))
        Assert.Equal(1, aForm.getIniFile.numberOfPriorities)
    End Sub

    <Fact>
    Public Sub aSentDictationArrivesWithItsFieldsAndItsFileIsGone()
        Dim dictation As String = sendNewDictation(port)
        ' The server files a dictation under the user's folder with its file name unchanged.
        Dim received As String = Path.Combine(dataFolder, "dictations", "doctor", Path.GetFileName(dictation))
        waitFor(Function() Not File.Exists(dictation) And File.Exists(received))
        Assert.False(File.Exists(dictation))
        Assert.True(File.Exists(received))
        ' The server logs each job as tab-separated fields: user, file name and work type first,
        ' the priority in field 4 and the patient ID in field 7.
        Dim details As String() = File.ReadAllText(Path.Combine(dataFolder, "dictations.txt")).Split(vbTab)
        Assert.Equal(New String() {"doctor", Path.GetFileName(dictation), "Surgery"}, details.Take(3).ToArray())
        Assert.Equal("1", details(4))
        Assert.Equal("P9", details(7))
    End Sub

    <Fact>
    Public Sub aDictationRenamedByItsPatientIDIsSentUnderItsFinalName()
        ' With appendPatientID set, the file is renamed with "_P9" before sending, and the audio
        ' folder ends up empty.
        aForm.getIniFile.appendPatientID = "Y"
        Dim dictation As String = sendNewDictation(port)
        Dim received As String = Path.Combine(dataFolder, "dictations", "doctor", Path.GetFileNameWithoutExtension(dictation) & "_P9.wav")
        waitFor(Function() File.Exists(received) And Directory.GetFiles(Path.Combine(appPath, "audio")).Length = 0)
        Assert.True(File.Exists(received))
        Assert.Empty(Directory.GetFiles(Path.Combine(appPath, "audio")))
    End Sub

    <Fact>
    Public Sub aSendToAServerThatIsDownStaysQueuedWithItsError()
        ' A fresh free port has no listener, so the send fails.
        Dim dictation As String = sendNewDictation(freePort())
        waitFor(Function() File.Exists(Path.Combine(appPath, "messages.txt")))
        Dim entries As Array = gui.getSendQueueEntries()
        Assert.Equal(1, entries.Length)
        Dim entry As SendQueueEntry = entries(0)
        Assert.StartsWith("Could not connect to the server 127.0.0.1:", entry.errorMessage)
        Assert.True(File.Exists(dictation))
        ' The failure text is also written to messages.txt as UTF-16, and the entry stays queued
        ' with its file kept.
        Assert.Equal(entry.errorMessage, File.ReadAllText(Path.Combine(appPath, "messages.txt"), Text.Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub theJobStatusPageListsTheSentDictation()
        Dim dictation As String = sendNewDictation(port)
        waitFor(Function() Not File.Exists(dictation))
        Dim viewer As New OpenNETCF.Windows.Forms.HTMLViewer
        gui.DisplayJobStatusHTML(viewer)
        Assert.Contains(Path.GetFileName(dictation), viewer.Source)
        Assert.Contains("Surgery", viewer.Source)
    End Sub

    <Fact>
    Public Sub aPortnexusUserIsCreatedFromThePhoneLinesNumber()
        ' The phone number comes from this environment variable; Finally clears it so that later
        ' tests do not see it.
        Environment.SetEnvironmentVariable("TAPI_PHONE_NUMBER", "+1 (555) 010-7788")
        Try
            Dim number As String = New PhoneNumber().getPhoneNumber()
            Assert.True(gui.isCreatePortnexusUserSuccessful("127.0.0.1", CStr(port), number))
        Finally
            Environment.SetEnvironmentVariable("TAPI_PHONE_NUMBER", Nothing)
        End Try
        ' Only the digits of the number are kept as the new user's id.
        Assert.Contains("15550107788;", File.ReadAllText(Path.Combine(dataFolder, "users.txt")))
    End Sub

End Class
