''' <summary>
''' One dictation through the program's Tape class on the native recorder stand-in, made, closed
''' and opened the way TapeGUI does it (rewind and fast forward are in RecorderTests), and the
''' device ID the registration request sends.
''' </summary>
Public Class TapeTests

    ''' <summary>
    ''' Names the environment variable that gives the WAV file the recorder reads as its microphone
    ''' input.
    ''' </summary>
    Public Const MIC As String = "RCDRCE_MIC_WAV"

    ''' <summary>
    ''' One second of 16-bit mono PCM at 8000 Hz: a 440 Hz tone at about a third of full scale.
    ''' </summary>
    Public Shared Function sineWav(ByVal aFile As String) As String
        Const rate As Integer = 8000
        Using w As New BinaryWriter(File.Create(aFile))
            w.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size is the 36 header bytes after it plus 16000 data bytes, which makes
            ' 16036.
            w.Write(36 + rate * 2)
            w.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16)
            w.Write(CShort(1))
            w.Write(CShort(1))
            w.Write(rate)
            ' Byte rate 16000 and block align 2 follow from one channel of two-byte samples.
            w.Write(rate * 2)
            w.Write(CShort(2))
            w.Write(CShort(16))
            w.Write(System.Text.Encoding.ASCII.GetBytes("data"))
            w.Write(rate * 2)
            For i As Integer = 0 To rate - 1
                ' Sample i is 12000·sin(2π·440·i/8000), so i = 0 gives 0, and the peak stays below
                ' 32767.
                w.Write(CShort(Math.Round(12000 * Math.Sin(2 * Math.PI * 440 * i / rate))))
            Next
        End Using
        Return aFile
    End Function

    <Fact>
    Public Sub aRecordedTapeReopensWithItsTextDatePriorityAndLength()
        Dim appPath As String = newAppFolder()
        ' The previous value is put back in Finally, so other tests keep their microphone input.
        Dim previousMic As String = Environment.GetEnvironmentVariable(MIC)
        Dim recorded As New Tape("doctor", appPath & "\audio", True)
        Dim peak As Integer = 0
        Environment.SetEnvironmentVariable(MIC, sineWav(Path.Combine(appPath, "mic.wav")))
        Try
            recorded.RecordIt(IntPtr.Zero)
            Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            ' The level is sampled every 100 ms for 2.5 s, and the highest value is kept.
            While clock.ElapsedMilliseconds < 2500
                Threading.Thread.Sleep(100)
                peak = Math.Max(peak, recorded.getRecordingLevel())
            End While
            recorded.StopIt()
        Finally
            Environment.SetEnvironmentVariable(MIC, previousMic)
        End Try
        ' The tape text holds semicolon-separated Key=Value pairs followed by the description.
        recorded.SetTapeText("Priority=High;WorkType=Memo;PatientID=P1;Knee")
        ' The priority read back is the integer set here; the "Priority=High" pair in the text
        ' does not set it.
        recorded.setPriority("1")
        recorded.Close()
        Assert.True(peak > 0, "the level of the microphone's tone")

        Dim reopened As New Tape(Assert.Single(Directory.GetFiles(Path.Combine(appPath, "audio"))))
        Assert.Equal("Memo", reopened.getWorkType())
        Assert.Equal("P1", reopened.getPatientID())
        Assert.Equal("Knee", reopened.getDescription())
        Assert.Equal(recorded.getCreateDate(), reopened.getCreateDate())
        Assert.Equal(recorded.getCreateTime(), reopened.getCreateTime())
        Assert.Equal(1, reopened.getPriority())
        ' A recording of about 2.5 s reopens with a length of 2.
        Assert.Equal(2, reopened.fileLength)
        reopened.Close()
    End Sub

    <Fact>
    Public Sub theDeviceIDIsTheHexOfTheMachineIDNotTheFallback()
        Dim id As String = DeviceID.GetDeviceID()
        ' The ID must differ from the fallback string and be 32 uppercase hex digits; where
        ' /etc/machine-id exists, it is that file's content in upper case.
        Assert.NotEqual("12345678900987654321", id)
        Assert.Matches("^[0-9A-F]{32}$", id)
        If File.Exists("/etc/machine-id") Then
            Assert.Equal(File.ReadAllText("/etc/machine-id").Trim().ToUpperInvariant(), id)
        End If
    End Sub

End Class
