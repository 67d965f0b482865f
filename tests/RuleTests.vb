''' <summary>
''' The rules under the recorder's jobs, one class per part: the slider, registration and the demo
''' period, the Sonnet URL table, the INI file, backups, and the small helpers.
''' </summary>
Public Class SliderTests

    ''' <summary>
    ''' A slider 200 pixels wide from x = 10 whose label covers x = 50 to 150, with a 10-pixel thumb.
    ''' </summary>
    Private Shared Function newSlider(ByVal thumb As Forms.PictureBox, ByVal labelLeft As Integer, ByVal labelWidth As Integer) As Slider
        ' The track label's bounds decide where a press may move the thumb, while the Slider's own
        ' 200-pixel width from x = 10 decides how pixels convert to values.
        Dim track As New Forms.Label
        track.SetBounds(labelLeft, 0, labelWidth, 10)
        thumb.SetBounds(0, 0, 10, 10)
        Return New Slider(200, 10, thumb, track)
    End Function

    <Fact>
    Public Sub aMaxOfZeroOrLessStopsEveryThumbMove()
        Dim thumb As New Forms.PictureBox
        Dim aSlider As Slider = newSlider(thumb, 10, 200)
        ' A positive maximum is set first, so that the assertions below show that dropping it to
        ' zero, or below zero, switches the slider off.
        aSlider.setSliderMax(400)
        For Each newMax As Long In New Long() {0, -5}
            aSlider.setSliderMax(newMax)
            ' With a maximum of 0 or −5, neither a move nor a test move is accepted, and the thumb
            ' and the value both stay at 0.
            Assert.False(aSlider.moveThumb(60))
            Assert.False(aSlider.willThumbMove(110))
            Assert.Equal(0, thumb.Left)
            Assert.Equal(0L, aSlider.value)
        Next
    End Sub

    <Fact>
    Public Sub setValueIgnoresNegativesAndClampsOnlyTheThumb()
        Dim thumb As New Forms.PictureBox
        Dim aSlider As Slider = newSlider(thumb, 10, 200)
        aSlider.setSliderMax(400)
        ' 100 of 400 is a quarter of the 200-pixel width: 10 + 50 = 60, minus 5 for half the
        ' 10-pixel thumb, gives 55.
        aSlider.setValue(100)
        Assert.Equal(55, thumb.Left)
        ' A negative value is dropped entirely, so both the value and the thumb keep their
        ' previous state.
        aSlider.setValue(-3)
        Assert.Equal(100L, aSlider.value)
        Assert.Equal(55, thumb.Left)
        ' A value past the maximum is stored as given, but the thumb stops at the right end: 10 +
        ' 200 − 5 = 205.
        aSlider.setValue(1000)
        Assert.Equal(1000L, aSlider.value)
        Assert.Equal(205, thumb.Left)
    End Sub

    <Fact>
    Public Sub moveThumbConvertsPixelsToAValueWithinMax()
        Dim thumb As New Forms.PictureBox
        Dim aSlider As Slider = newSlider(thumb, 10, 300)
        aSlider.setSliderMax(400)
        ' Pixel 60 lies 50 pixels into the 200-pixel width: 50 ÷ 200 × 400 = 100, and the thumb is
        ' centred there at 55.
        Assert.True(aSlider.moveThumb(60))
        Assert.Equal(100L, aSlider.value)
        Assert.Equal(55, thumb.Left)
        ' The wider 300-pixel label accepts x = 300. That works out to 290 ÷ 200 × 400 = 580,
        ' which is clamped to the maximum of 400, so the thumb ends at 205.
        Assert.True(aSlider.moveThumb(300))
        Assert.Equal(400L, aSlider.value)
        Assert.Equal(205, thumb.Left)
    End Sub

    <Fact>
    Public Sub willThumbMoveUsesTheLabelBoundsWithBothEdges()
        Dim aSlider As Slider = newSlider(New Forms.PictureBox, 50, 100)
        aSlider.setSliderMax(400)
        ' Both label edges, 50 and 150, count as inside; one pixel beyond either edge does not.
        Assert.True(aSlider.willThumbMove(50))
        Assert.True(aSlider.willThumbMove(150))
        Assert.False(aSlider.willThumbMove(49))
        Assert.False(aSlider.willThumbMove(151))
        ' Inside sliderLeft..sliderLeft + sliderWidth (10..210) but outside the label.
        Assert.False(aSlider.willThumbMove(20))
        Assert.False(aSlider.willThumbMove(200))
    End Sub

End Class

Public Class OpusRegisterTests

    <Fact>
    Public Sub urlEncodeKeepsLettersAndDigitsAndEscapesTheRestInLowerCaseHex()
        ' A space becomes "+" and every other character that is not a letter or digit becomes "%"
        ' plus lower-case hex. é comes out as the single byte e9, not as a two-byte sequence.
        Assert.Equal("Ab9+z%2d%40%e9%2f%7e", New OpusRegister().urlEncode("Ab9 z-@é/~"))
    End Sub

    Private Shared Function demoValue(ByVal name As String) As Object
        ' CreateSubKey opens the key, making it if absent. GetValue yields Nothing when the value
        ' is missing.
        Dim key As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(OpusRegister.REGISTRATION_KEY)
        Dim value As Object = key.GetValue(name, Nothing)
        key.Close()
        Return value
    End Function

    Private Shared Function hasExpiredWith(ByVal daysRemaining As Integer, ByVal lastUse As DateTime) As Boolean
        Dim key As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(OpusRegister.REGISTRATION_KEY)
        ' Seeds a remaining-day count and a last-use time, then runs one expiry check, which may
        ' rewrite both values.
        key.SetValue("dd", daysRemaining)
        key.SetValue("dld", lastUse.Ticks.ToString())
        key.Close()
        Return New OpusRegister().hasDemoPeriodExpired()
    End Function

    Private Shared Sub deleteValues(ByVal ParamArray names As String())
        ' The write-enabled desktop registry API is used for deleting values. A missing key or
        ' value is simply skipped.
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(OpusRegister.REGISTRATION_KEY, True)
        If key IsNot Nothing Then
            For Each name As String In names
                key.DeleteValue(name, False)
            Next
            key.Close()
        End If
    End Sub

    <Fact>
    Public Sub theDemoPeriodStartsAt14DaysAndCountsDownSinceTheLastUse()
        Try
            ' Starts with neither value present, so the check below is a first run.
            deleteValues("dd", "dld")
            Dim before As Long = DateTime.Now.Ticks
            ' A first run is not expired. It stores 14 days and sets the last use to a moment
            ' between before and now.
            Assert.False(New OpusRegister().hasDemoPeriodExpired())
            Assert.Equal(14, CInt(demoValue("dd")))
            Assert.InRange(CLng(demoValue("dld")), before, DateTime.Now.Ticks)

            ' Three days since the last use turns 14 into 11 and moves the last use up to the
            ' current time.
            Assert.False(hasExpiredWith(14, DateTime.Now.AddDays(-3)))
            Assert.Equal(11, CInt(demoValue("dd")))
            Assert.InRange(CLng(demoValue("dld")), DateTime.Now.AddMinutes(-1).Ticks, DateTime.Now.Ticks)

            ' 4 − 3 leaves one day, which is still open; 3 − 3 leaves none, which is expired. A
            ' count of 0 is expired at once, and so is 15, one more than the starting 14.
            Assert.False(hasExpiredWith(4, DateTime.Now.AddDays(-3)))
            Assert.True(hasExpiredWith(3, DateTime.Now.AddDays(-3)))
            Assert.True(hasExpiredWith(0, DateTime.Now))
            Assert.True(hasExpiredWith(15, DateTime.Now))
        Finally
            deleteValues("dd", "dld")
        End Try
    End Sub

    ''' <summary>
    ''' Answers one HTTP request, read up to its blank line, with a refusal page.
    ''' </summary>
    Private Shared Sub answerWithARefusal(ByVal listener As System.Net.Sockets.TcpListener)
        Try
            Using client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                ' The receive timeout bounds how long a request that never arrives can block this
                ' thread.
                client.ReceiveTimeout = 10000
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, System.Text.Encoding.ASCII)
                Dim line As String
                ' Reads header lines up to the blank line that ends them, or up to the end of the
                ' stream.
                Do
                    line = reader.ReadLine()
                Loop Until line Is Nothing OrElse line = ""
                ' The <!error> marker precedes the refusal text. The test expects exactly the text
                ' between the marker and <br> as the answer.
                Dim reply As String = "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & _
                    "<html><body><!error>Serial number not valid.<br></body></html>"
                Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(reply)
                stream.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As Exception
            ' The listener was stopped before a request came.
        End Try
    End Sub

    <Fact>
    Public Sub aRefusedRegistrationIsReportedAndTheDeviceStaysUnregistered()
        ' Port 0 lets the system pick a free loopback port, which is read back from LocalEndpoint.
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
        ' The fake server runs as a background thread, so a stuck accept cannot keep the test
        ' process alive.
        Dim server As New Threading.Thread(Sub() answerWithARefusal(listener))
        server.IsBackground = True
        server.Start()
        Dim oldProxy As System.Net.IWebProxy = System.Net.WebRequest.DefaultWebProxy
        Try
            ' Making the listener the default proxy routes the registration's HTTP request to the
            ' fake server, whatever host it names.
            System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & port)
            Dim answer As String = New OpusRegister("BAD-0001", "doc@example.org", "Ann", "Lee", "Oslo", "Norway", "Main St 1", "0150").sendRegistrationRequest()
            Assert.Equal("Serial number not valid.", answer)
            ' After a refusal, a fresh OpusRegister still finds the device unregistered.
            Assert.False(New OpusRegister().isDeviceRegistered())
        Finally
            ' The proxy is restored and the listener stopped, which makes a still-waiting accept
            ' throw and end the thread. The join waits at most five seconds, and any stored
            ' registration values are removed.
            System.Net.WebRequest.DefaultWebProxy = oldProxy
            listener.Stop()
            server.Join(5000)
            deleteValues(OpusRegister.REGISTRATION_PARAMETER, OpusRegister.SERIALNUMBER_PARAMETER)
        End Try
    End Sub

End Class

Public Class SonnetURLEncrypterTests

    <Fact>
    Public Sub theTableIsNotItsOwnInverse()
        ' "M" turns into "-", but "-" turns into "T" rather than back into "M", so encrypting
        ' twice does not undo the first pass. Characters map one by one, as "Ab1" shows.
        Assert.Equal("-", SonnetURLEncrypter.encrypt("M"))
        Assert.Equal("T", SonnetURLEncrypter.encrypt("-"))
        Assert.Equal("!1S", SonnetURLEncrypter.encrypt("Ab1"))
    End Sub

    <Fact>
    Public Sub anEmptyStringGivesNothing()
        ' An empty input yields Nothing rather than an empty string.
        Assert.Null(SonnetURLEncrypter.encrypt(""))
    End Sub

End Class

Public Class IniFileTests

    Public Const AUDIO_KEY As String = "Software\Apps\JallaVia Corp. OPUS"

    ''' <summary>
    ''' The INI file of the folder, loaded as the program loads it.
    ''' </summary>
    Public Shared Function loadIni(ByVal appPath As String) As IniFile
        ' The path is joined with a backslash, matching the paths IniFile builds, and
        ' setAllIniValues reads the file into the fields.
        Dim ini As New IniFile(appPath & "\VoiceWave.ini", appPath)
        ini.setAllIniValues()
        Return ini
    End Function

    Public Shared Sub registerAudioDir(ByVal audioDir As String)
        Dim key As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(AUDIO_KEY)
        key.SetValue("audioDir", audioDir)
        key.Close()
    End Sub

    ''' <summary>
    ''' Removes the whole key, so that the next load writes its own audio folder into it.
    ''' </summary>
    Public Shared Sub unregisterAudioDir()
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(AUDIO_KEY, False)
    End Sub

    <Fact>
    Public Sub buttonIndexesAreStoredAndReadBackWith193Added()
        Dim appPath As String = newAppFolder()
        Dim iniPath As String = Path.Combine(appPath, "VoiceWave.ini")
        Dim ini As IniFile = loadIni(appPath)
        ' Index 194 is written as 1, and a stored 3 reads back as 196, so the stored number is the
        ' index minus 193.
        ini.playButton = 194
        ini.writeIniFile()
        Assert.Contains("playButton=1", File.ReadAllLines(iniPath))

        File.WriteAllText(iniPath, "[VoiceWave]" & vbCrLf & "playButton=3" & vbCrLf)
        Assert.Equal(196, loadIni(appPath).playButton)
    End Sub

    <Fact>
    Public Sub addPatientIDKeepsANewIDOnceAndWhenFullDropsTheFirst()
        Dim ini As IniFile = loadIni(newAppFolder())
        ' Adding an ID that is already present does nothing.
        ini.addPatientID("P1")
        ini.addPatientID("P1")
        Assert.Equal(1, Array.FindAll(ini.patientIDS, Function(id) id = "P1").Length)
        ' Fills the list up to MAX_PATIENT_IDS in order. The checks at positions 0 and 49 assume
        ' fifty slots.
        For i As Integer = 2 To IniFile.MAX_PATIENT_IDS
            ini.addPatientID("P" & i)
        Next
        Assert.Equal("P1", ini.patientIDS(0))
        Assert.Equal("P50", ini.patientIDS(49))

        ' Once the list is full, a new ID drops the first one, moves the rest down one place, and
        ' goes into the last slot.
        ini.addPatientID("P51")
        Assert.Equal(-1, Array.IndexOf(ini.patientIDS, "P1"))
        Assert.Equal("P2", ini.patientIDS(0))
        Assert.Equal("P50", ini.patientIDS(48))
        Assert.Equal("P51", ini.patientIDS(49))
    End Sub

    <Fact>
    Public Sub getBackupDirFollowsTheRegisteredAudioFolder()
        Dim appPath As String = newAppFolder()
        Dim ini As IniFile = loadIni(appPath)
        ' With no audio folder registered, the backup folder is audio\backup under the application
        ' folder. A registered audioDir takes over at once, with \backup appended.
        Assert.Equal(appPath & "\audio\backup", ini.getBackupDir())
        registerAudioDir("\Storage Card\audio")
        Assert.Equal("\Storage Card\audio\backup", ini.getBackupDir())
    End Sub

End Class

Public Class TapeGUITests

    ''' <summary>
    ''' A file whose age counts for FileInfo.CreationTime both on Windows and under Mono on Linux,
    ''' where Mono takes the older of the last write time and the inode change time.
    ''' </summary>
    Private Shared Sub makeFile(ByVal aPath As String, ByVal age As TimeSpan)
        ' Both times are set back, so the file's age holds wherever CreationTime gets its value.
        File.WriteAllBytes(aPath, New Byte() {1, 2, 3})
        File.SetCreationTime(aPath, DateTime.Now.Subtract(age))
        File.SetLastWriteTime(aPath, DateTime.Now.Subtract(age))
    End Sub

    <Fact>
    Public Sub closingOnAFirstStartBacksUpIntoAudioBackupAndDeletesBackupsOlderThanBackupDays()
        Dim appPath As String = newAppFolder()
        Dim audio As String = Path.Combine(appPath, "audio")
        Dim backup As String = Path.Combine(audio, "backup")
        ' backup=Y turns backups on, and backupDays=5 sets the age limit.
        File.WriteAllText(Path.Combine(appPath, "VoiceWave.ini"), "[VoiceWave]" & vbCrLf & "backup=Y" & vbCrLf & "backupDays=5" & vbCrLf)
        Directory.CreateDirectory(backup)
        ' At six days old, old.wav is past the five-day limit; at four days, recent.wav is within
        ' it.
        makeFile(Path.Combine(backup, "old.wav"), TimeSpan.FromDays(6))
        makeFile(Path.Combine(backup, "recent.wav"), TimeSpan.FromDays(4))
        Dim aForm As RecorderForm = openRecorder(appPath)
        recordNew(aForm, 2500)
        aForm.getTextFilename.Text = "knee"
        Using closer As New DialogCloser
            ' Closing the dictation must show no dialog. It copies knee.wav byte for byte into
            ' audio\backup and deletes only the backup older than backupDays.
            commandButton(aForm, "Close").PerformClick()
            Assert.Equal(0, closer.closed)
        End Using
        aForm.Close()
        Assert.Equal(File.ReadAllBytes(Path.Combine(audio, "knee.wav")), File.ReadAllBytes(Path.Combine(backup, "knee.wav")))
        Assert.False(File.Exists(Path.Combine(backup, "old.wav")))
        Assert.True(File.Exists(Path.Combine(backup, "recent.wav")))
    End Sub

End Class

Public Class SendQueueEntryTests

    <Fact>
    Public Sub theListTextIsDateTimeWorkTypeAndLengthAndThePercentHasASign()
        Dim dictation As String = Path.Combine(newAppFolder(), "audio", "memo.wav")
        File.WriteAllBytes(dictation, New Byte() {1, 2, 3, 4})
        ' Creation and last-write times are both set, so the list shows this moment. The
        ' dictation's 125 seconds appear as 02:05.
        Dim created As New DateTime(2024, 3, 5, 14, 7, 0)
        File.SetCreationTime(dictation, created)
        File.SetLastWriteTime(dictation, created)
        Dim entry As New SendQueueEntry(New Tape(dictation, "Memo", "Knee", "2", 125, 4, "P7"))
        Assert.Equal(created.ToShortDateString() & " " & created.ToShortTimeString() & ", Memo, 02:05", entry.ToString())
        ' The percent string is the number with a "%" sign directly after it.
        entry.percentDone = 45
        Assert.Equal("45%", entry.getPercentDoneString())
    End Sub

End Class

Public Class MailAttachmentTests

    <Fact>
    Public Sub aMissingFileIsRejectedWithItsPath()
        Dim missing As String = Path.Combine(newAppFolder(), "missing.wav")
        ' The constructor checks that the file exists and puts the missing path in ParamName.
        Dim e As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New MailAttachment(missing))
        Assert.Equal(missing, e.ParamName)
    End Sub

End Class

Public Class DumperTests

    <Fact>
    Public Sub dumpAppendsUTF16TextWithoutALineBreakOrByteOrderMark()
        Dim folder As String = newAppFolder()
        ' Each dump appends to dump.txt in the given folder. The two texts join with no separator,
        ' as UTF-16 little-endian bytes without a byte order mark.
        Dim aDumper As New Dumper(folder)
        aDumper.dump("Knee é")
        aDumper.dump("done")
        Assert.Equal(System.Text.Encoding.Unicode.GetBytes("Knee édone"), File.ReadAllBytes(Path.Combine(folder, "dump.txt")))
    End Sub

End Class

Public Class PhoneNumberTests

    <Fact>
    Public Sub onlyTheDigitsOfTheLineAddressAreKept()
        ' The line address comes from TAPI_PHONE_NUMBER, whose old value is put back afterwards.
        Dim oldNumber As String = Environment.GetEnvironmentVariable("TAPI_PHONE_NUMBER")
        Try
            Environment.SetEnvironmentVariable("TAPI_PHONE_NUMBER", "+1 (555) 010-7788")
            ' Every sign, space, parenthesis and dash is dropped, leaving "15550107788".
            Assert.Equal("15550107788", New PhoneNumber().getPhoneNumber())
        Finally
            Environment.SetEnvironmentVariable("TAPI_PHONE_NUMBER", oldNumber)
        End Try
    End Sub

End Class

Public Class VolumeAdjusterTests

    ''' <summary>
    ''' The largest sample of a dictation, whose data chunk follows the 44-byte header.
    ''' </summary>
    Private Shared Function recordedPeak(ByVal aFile As String) As Integer
        Dim bytes As Byte() = File.ReadAllBytes(aFile)
        ' Bytes 40–43 hold the data length. Samples are read as 16-bit signed values from offset
        ' 44 onward, and the function's own name carries the running maximum, starting from 0.
        For i As Integer = 44 To 43 + BitConverter.ToInt32(bytes, 40) Step 2
            recordedPeak = Math.Max(recordedPeak, Math.Abs(CInt(BitConverter.ToInt16(bytes, i))))
        Next
    End Function

    <Fact>
    Public Sub theRecordingFollowsTheVolumeClampedTo0Through100()
        Dim appPath As String = newAppFolder()
        Dim previousMic As String = Environment.GetEnvironmentVariable(TapeTests.MIC)
        ' The microphone input is replaced by a sine file, so the recorded peak depends only on
        ' the volume.
        Environment.SetEnvironmentVariable(TapeTests.MIC, TapeTests.sineWav(Path.Combine(appPath, "mic.wav")))
        Dim adjuster As New VolumeAdjuster
        Dim aForm As RecorderForm = openRecorder(appPath)
        Try
            Using closer As New DialogCloser
                ' 25 percent records a peak of 3000. 150 is clamped to 100 and records 12000, four
                ' times as much, so the level scales linearly with the volume.
                For Each percent As Integer In New Integer() {25, 150}
                    adjuster.setMicrophoneVolume(percent, False)
                    recordNew(aForm, 2500)
                    aForm.getTextFilename.Text = "at" & percent
                    commandButton(aForm, "Close").PerformClick()
                Next
                ' Setting −5, which clamps to 0, and pumping briefly must not raise any dialog.
                adjuster.setMicrophoneVolume(-5, False)
                pump(300)
                Assert.Equal(0, closer.closed)
            End Using
        Finally
            ' Restores full volume and the previous microphone setting, then closes the window,
            ' even if a step above failed.
            adjuster.setMicrophoneVolume(100, True)
            Environment.SetEnvironmentVariable(TapeTests.MIC, previousMic)
            aForm.Close()
        End Try
        Assert.Equal(3000, recordedPeak(Path.Combine(appPath, "audio", "at25.wav")))
        Assert.Equal(12000, recordedPeak(Path.Combine(appPath, "audio", "at150.wav")))
    End Sub

End Class
