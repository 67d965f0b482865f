''' <summary>
''' The recorder window as Sub Main opens it: skins, recording, closing and reopening a
''' dictation, the smartphone keypad, email, and playing back.
''' </summary>
Public Class RecorderTests

    <Fact>
    Public Sub opensWithThePocketPCAndTheSmartphoneSkin()
        ' With the default skin and nothing loaded, the tape picture sits at the skin's tapeX and
        ' shows the empty-tape image. The title ends in "(demo)", which the other tests keep by
        ' restoring the full demo count in setDemoDays.
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        Assert.Equal(aForm.getSkin.tapeX, aForm.getImageTape.Left)
        Assert.Same(aForm.getSkin.noTapeImage, aForm.getImageTape.Image)
        Assert.Same(aForm.getSkin.recordButtonUpImage, aForm.getRecordPictureBox.Image)
        Assert.EndsWith("(demo)", aForm.Text)
        aForm.Close()

        ' True opens the smartphone skin instead. There, getSkin is read as a SmartphoneSkin, and
        ' the record button starts in its highlighted image rather than its plain up image.
        aForm = openRecorder(newAppFolder(), True)
        Dim aSkin As SmartphoneSkin = aForm.getSkin
        Assert.Equal(aSkin.recordButtonX, aForm.getRecordPictureBox.Left)
        Assert.Same(aSkin.recordHighlightImage, aForm.getRecordPictureBox.Image)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub aClosedDictationOpensWithItsFields()
        Dim appPath As String = newAppFolder()
        Dim aForm As RecorderForm = openRecorder(appPath)
        ' The fields are filled in only after recording, so Close has to store them with the
        ' dictation itself. The blank description afterwards shows that Close also reset the form.
        recordNew(aForm, 2500)
        aForm.getComboWorkType.Text = "Memo"
        aForm.getComboPriority.SelectedIndex = 0
        aForm.getComboPatientID.Text = "P7"
        aForm.getTextDescription.Text = "Knee follow-up"
        commandButton(aForm, "Close").PerformClick()
        Assert.Equal("", aForm.getTextDescription.Text)

        ' The fresh audio folder holds only the dictation just closed, so the first file is that
        ' dictation. Inserting it again must restore every field: work type, patient, description,
        ' priority index 0, and the bare file name in the file name box.
        Dim dictation As String = Directory.GetFiles(Path.Combine(appPath, "audio"))(0)
        tapeGUIOf(aForm).insertFile(dictation)
        Assert.Equal("Memo", aForm.getComboWorkType.Text)
        Assert.Equal("P7", aForm.getComboPatientID.Text)
        Assert.Equal("Knee follow-up", aForm.getTextDescription.Text)
        Assert.Equal(0, aForm.getComboPriority.SelectedIndex)
        Assert.Equal(Path.GetFileName(dictation), aForm.getTextFilename.Text)
        aForm.Close()
    End Sub

    ''' <summary>
    ''' Hands a key-down message to the window as the message loop does.
    ''' </summary>
    Private Shared Sub pressKey(ByVal aForm As RecorderForm, ByVal key As Forms.Keys)
        ' 0x100 is the Windows key-down message. PreProcessMessage returns True when the form
        ' consumes the key, so a key the recorder ignores fails the test rather than passing
        ' unnoticed.
        Const WM_KEYDOWN As Integer = &H100
        Assert.True(aForm.PreProcessMessage(Forms.Message.Create(aForm.Handle, WM_KEYDOWN, New IntPtr(key), IntPtr.Zero)))
    End Sub

    <Fact>
    Public Sub theSmartphoneKeysMoveTheHighlightAndPressIt()
        Dim aForm As RecorderForm = openRecorder(newAppFolder(), True)
        Dim gui As TapeGUISmartphone = tapeGUIOf(aForm)
        ' The highlight starts on record, as the first test shows. Right steps through play,
        ' rewind and fast forward, then wraps back to record; Left walks the same ring the other
        ' way.
        Dim rightOrder As Func(Of Boolean)() = {AddressOf gui.isPlayHilighted, AddressOf gui.isRewindHilighted, AddressOf gui.isFFHilighted, AddressOf gui.isRecordHilighted}
        For Each isHighlighted As Func(Of Boolean) In rightOrder
            pressKey(aForm, Forms.Keys.Right)
            Assert.True(isHighlighted())
        Next
        Dim leftOrder As Func(Of Boolean)() = {AddressOf gui.isFFHilighted, AddressOf gui.isRewindHilighted, AddressOf gui.isPlayHilighted, AddressOf gui.isRecordHilighted}
        For Each isHighlighted As Func(Of Boolean) In leftOrder
            pressKey(aForm, Forms.Keys.Left)
            Assert.True(isHighlighted())
        Next
        ' With record highlighted, Enter presses it. The first press starts recording and leaves
        ' the highlight on record; the second press stops the recording.
        pressKey(aForm, Forms.Keys.Enter)
        Assert.True(gui.isRecording())
        Assert.True(gui.isRecordHilighted())
        pressKey(aForm, Forms.Keys.Enter)
        Assert.False(gui.isRecording())
        aForm.Close()
    End Sub

    Private Shared Sub setDemoDays(ByVal days As Integer)
        ' The last-use time is stored as now, so the next check counts down from the current
        ' moment and the given number of days applies unchanged.
        Dim demoKey As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(OpusRegister.REGISTRATION_KEY)
        demoKey.SetValue(OpusRegister.DEMO_DAYS_REMAINING_PARAMETER, days)
        demoKey.SetValue(OpusRegister.DEMO_LAST_DATE_USED_PARAMETER, DateTime.Now.Ticks.ToString())
        demoKey.Close()
    End Sub

    <Fact>
    Public Sub theRecorderOpensOnlyInTheDemoPeriodOrOnARegisteredDevice()
        Dim appPath As String = newAppFolder()
        Try
            ' With no days left, openRecorder returns Nothing instead of a window and shows
            ' exactly one dialog, which DialogCloser dismisses and counts.
            setDemoDays(0)
            Using closer As New DialogCloser
                Assert.Null(RecorderForm.openRecorder(appPath, False))
                Assert.Equal(1, closer.closed)
            End Using
            ' Days remain here, yet a VoiceWave.ini with dms=1 is still refused the same way,
            ' again with exactly one dialog.
            setDemoDays(5)
            File.WriteAllText(Path.Combine(appPath, "VoiceWave.ini"), "[VoiceWave]" & vbLf & "dms=1" & vbLf)
            Using closer As New DialogCloser
                Assert.Null(RecorderForm.openRecorder(appPath, False))
                Assert.Equal(1, closer.closed)
            End Using
        Finally
            ' Other tests open the recorder in its demo period, so the full count is put back even
            ' when an assertion above fails.
            setDemoDays(OpusRegister.MAX_DEMO_DAYS)
        End Try
    End Sub

    <Fact>
    Public Sub rewindFastForwardAndTheThumbMoveThroughTheTape()
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        recordNew(aForm, 2500)
        Dim gui As TapeGUI = tapeGUIOf(aForm)
        ' After a 2500 ms recording, two seconds of pumped messages are enough for rewinding to
        ' reach 00:00 and stop by itself. Fast forward likewise stops at the end, which the status
        ' shows as 00:02 for the 2.5-second tape.
        click(aForm.getRewindPictureBox)
        Assert.True(gui.isRewinding())
        pump(2000)
        Assert.Equal("Stopped 00:00 / 00:02", aForm.getStatusLabel.Text)
        click(aForm.getFFPictureBox)
        Assert.True(gui.isForwarding())
        pump(2000)
        Assert.Equal("Stopped 00:02 / 00:02", aForm.getStatusLabel.Text)

        Dim track As Forms.Control = aForm.getSliderLabel
        Dim thumb As Forms.PictureBox = aForm.getThumbPictureBox
        ' Mouse coordinates are relative to the thumb, so subtracting thumb.Left puts the pointer
        ' over the middle of the track; half of 2.5 seconds shows as 00:01. The thumb shows its
        ' tap image only while held. After a drag, the stopped status reads "of" rather than "/".
        raise(thumb, "OnMouseDown", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 1, 0, 0, 0))
        Assert.Same(aForm.getSkin.sliderButtonTapImage, thumb.Image)
        raise(thumb, "OnMouseMove", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 0, track.Left + track.Width \ 2 - thumb.Left, 0, 0))
        raise(thumb, "OnMouseUp", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 1, 0, 0, 0))
        Assert.Same(aForm.getSkin.sliderButtonImage, thumb.Image)
        Assert.Equal("Stopped 00:01 of 00:02", aForm.getStatusLabel.Text)
        ' Play must start from where the thumb was dropped, not from the beginning of the tape.
        click(aForm.getPlayPictureBox)
        pump(400)
        Assert.StartsWith("Playing 00:01 / 00:02", aForm.getStatusLabel.Text)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub insertRecordingRecordsOverTheTapeFromTheThumb()
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        recordNew(aForm, 3200)
        Dim thumb As Forms.PictureBox = aForm.getThumbPictureBox
        raise(thumb, "OnMouseDown", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 1, 0, 0, 0))
        ' Dragging to the track's left edge moves the position to the start of the tape.
        raise(thumb, "OnMouseMove", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 0, aForm.getSliderLabel.Left - thumb.Left, 0, 0))
        raise(thumb, "OnMouseUp", New Forms.MouseEventArgs(Forms.MouseButtons.Left, 1, 0, 0, 0))
        ' Pressing stop while stopped after a drag starts an insert recording: the stop box takes
        ' the insert-down image and the status says Recording. After about 1.3 seconds the
        ' position is 00:01 and the length is still 00:03, so the new audio replaced part of the
        ' 3.2-second tape rather than lengthening it.
        click(aForm.getStopPictureBox)
        Assert.Same(aForm.getSkin.recordInsertButtonDownImage, aForm.getStopPictureBox.Image)
        Assert.StartsWith("Recording", aForm.getStatusLabel.Text)
        pump(1300)
        click(aForm.getStopPictureBox)
        Assert.Equal("Stopped 00:01 / 00:03", aForm.getStatusLabel.Text)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub thePatientListComesFromPatientIniAndATypedIDIsKept()
        Dim appPath As String = newAppFolder()
        ' Each patient.ini line is an ID and a name split at the semicolon, and they fill the two
        ' combo boxes in file order.
        File.WriteAllText(Path.Combine(appPath, "patient.ini"), "P1;Anna Berg" & vbLf & "P2;Carl Dahl" & vbLf)
        Dim aForm As RecorderForm = openRecorder(appPath)
        Assert.Equal(New Object() {"P1", "P2"}, aForm.getComboPatientID.Items.Cast(Of Object).ToArray())
        Assert.Equal(New Object() {"Anna Berg", "Carl Dahl"}, aForm.getComboPatientName.Items.Cast(Of Object).ToArray())
        ' Leaving the ID box with an unknown ID adds it to the INI's patient list and writes it to
        ' VoiceWave.ini at once, as PatientID1.
        aForm.getComboPatientID.Text = "P77"
        raise(aForm.getComboPatientID, "OnLeave", EventArgs.Empty)
        Assert.Contains("P77", aForm.getIniFile.patientIDS)
        Assert.Contains("PatientID1=P77", File.ReadAllText(Path.Combine(appPath, "VoiceWave.ini")))
        aForm.Close()
    End Sub

    <Fact>
    Public Sub theStatusIsInFrenchWhenTheLanguageIs2()
        Dim appPath As String = newAppFolder()
        ' language=2 switches the status words to French. After 1.6 seconds of recording, both the
        ' position and the length read 00:01.
        File.WriteAllText(Path.Combine(appPath, "VoiceWave.ini"), "[VoiceWave]" & vbLf & "language=2" & vbLf)
        Dim aForm As RecorderForm = openRecorder(appPath)
        commandButton(aForm, "New").PerformClick()
        click(aForm.getRecordPictureBox)
        pump(1600)
        Assert.StartsWith("Enregistrement 00:01 / 00:01", aForm.getStatusLabel.Text)
        click(aForm.getRecordPictureBox)
        Assert.StartsWith("Arrêt", aForm.getStatusLabel.Text)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub theWindowStartsRecordingWhenRecordOnStartupIsY()
        Dim appPath As String = newAppFolder()
        ' recordOnStartup=Y makes the window start recording as it opens, without any click.
        File.WriteAllText(Path.Combine(appPath, "VoiceWave.ini"), "[VoiceWave]" & vbLf & "recordOnStartup=Y" & vbLf)
        Dim aForm As RecorderForm = openRecorder(appPath)
        Assert.StartsWith("Recording", aForm.getStatusLabel.Text)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub jobStatusWithoutAServerShowsItsMessageAndTheWindowStaysOpen()
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        Using closer As New DialogCloser
            ' The second item of the second menu asks for the job status. With no server it must
            ' report through dialogs and leave the window open.
            aForm.Menu.MenuItems(1).MenuItems(1).PerformClick()
            ' The message, then the empty job status page.
            Assert.Equal(2, closer.closed)
        End Using
        Assert.True(aForm.Visible)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub aSkinWithoutItsCfgIsRejectedWithThePath()
        Dim appPath As String = newAppFolder()
        ' The error must name the full path of the missing Skins\Missing\Missing.cfg.
        Dim e As Exception = Assert.Throws(Of Exception)(Sub() Call New Skin().loadSkinConfiguration(appPath, "Missing"))
        Assert.Contains(Path.Combine(appPath, "Skins", "Missing", "Missing.cfg"), e.Message)
    End Sub

    <Fact>
    Public Sub aSkinWhoseInsertImageIsMissingOpensWithItsRecordButton()
        Dim appPath As String = newAppFolder()
        ' Without insert_up.bmp, the skin's insert image stays Nothing. The window still opens,
        ' with the record box at x = 188 showing the ordinary record image.
        File.Delete(Path.Combine(appPath, "Skins", "PocketPC", "insert_up.bmp"))
        Dim aForm As RecorderForm = openRecorder(appPath)
        Assert.Null(aForm.getSkin.recordInsertButtonUpImage)
        Assert.Equal(188, aForm.getRecordPictureBox.Left)
        Assert.Same(aForm.getSkin.recordButtonUpImage, aForm.getRecordPictureBox.Image)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub anEmailedDictationLandsInTheOutbox()
        Dim outbox As String = Path.Combine(newAppFolder(), "outbox")
        Environment.SetEnvironmentVariable("TMAIL_OUTBOX", outbox)
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        recordNew(aForm, 2500)
        aForm.getTextFilename.Text = "knee"
        Dim dictation As String = "knee.wav"
        commandButton(aForm, "Email").PerformClick()
        Dim waited As Integer = 0
        ' tmail runs as its own program, so the loop keeps pumping messages for at most 100 × 100
        ' ms, about ten seconds, until the copy appears.
        While Not File.Exists(Path.Combine(outbox, dictation)) And waited < 100
            pump(100)
            waited = waited + 1
        End While
        Assert.True(File.Exists(Path.Combine(outbox, dictation)))
        aForm.Close()
    End Sub

    <Fact>
    Public Sub playingRunsToTheEndAndStops()
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        recordNew(aForm, 2500)
        Dim gui As TapeGUI = tapeGUIOf(aForm)
        ' The thumb is put at x = 0, so playback has the whole 2.5-second tape to run through.
        aForm.getThumbPictureBox.Left = 0
        click(aForm.getPlayPictureBox)
        Assert.True(gui.isPlaying())
        Dim waited As Integer = 0
        ' The loop polls for at most about ten seconds. Reaching the end must stop playback by
        ' itself, show the full length as the position, and return the play button to its up
        ' image.
        While gui.isPlaying() And waited < 100
            pump(100)
            waited = waited + 1
        End While
        Assert.StartsWith("Stopped 00:02 / 00:02", aForm.getStatusLabel.Text)
        Assert.Same(aForm.getSkin.playButtonUpImage, aForm.getPlayPictureBox.Image)
        aForm.Close()
    End Sub

End Class
