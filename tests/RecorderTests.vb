''' <summary>
''' The recorder window as Sub Main opens it: skins, recording, closing and reopening a
''' dictation, the smartphone keypad, email, and playing back.
''' </summary>
Public Class RecorderTests

    <Fact>
    Public Sub opensWithThePocketPCAndTheSmartphoneSkin()
        Dim aForm As RecorderForm = openRecorder(newAppFolder())
        Assert.Equal(aForm.getSkin.tapeX, aForm.getImageTape.Left)
        Assert.Same(aForm.getSkin.noTapeImage, aForm.getImageTape.Image)
        Assert.Same(aForm.getSkin.recordButtonUpImage, aForm.getRecordPictureBox.Image)
        Assert.EndsWith("(demo)", aForm.Text)
        aForm.Close()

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
        recordNew(aForm, 2500)
        aForm.getComboWorkType.Text = "Memo"
        aForm.getComboPriority.SelectedIndex = 0
        aForm.getComboPatientID.Text = "P7"
        aForm.getTextDescription.Text = "Knee follow-up"
        commandButton(aForm, "Close").PerformClick()
        Assert.Equal("", aForm.getTextDescription.Text)

        Dim dictation As String = Directory.GetFiles(Path.Combine(appPath, "audio"))(0)
        tapeGUIOf(aForm).insertFile(dictation)
        Assert.Equal("Memo", aForm.getComboWorkType.Text)
        Assert.Equal("P7", aForm.getComboPatientID.Text)
        Assert.Equal("Knee follow-up", aForm.getTextDescription.Text)
        Assert.Equal(0, aForm.getComboPriority.SelectedIndex)
        Assert.Equal(Path.GetFileName(dictation), aForm.getTextFilename.Text)
        aForm.Close()
    End Sub

    <Fact>
    Public Sub theSmartphoneKeysMoveTheHighlightAndPressIt()
        Dim aForm As RecorderForm = openRecorder(newAppFolder(), True)
        Dim gui As TapeGUISmartphone = tapeGUIOf(aForm)
        Dim rightOrder As Func(Of Boolean)() = {AddressOf gui.isPlayHilighted, AddressOf gui.isRewindHilighted, AddressOf gui.isFFHilighted, AddressOf gui.isRecordHilighted}
        For Each isHighlighted As Func(Of Boolean) In rightOrder
            raise(aForm, "OnKeyDown", New Forms.KeyEventArgs(Forms.Keys.Right))
            Assert.True(isHighlighted())
        Next
        Dim leftOrder As Func(Of Boolean)() = {AddressOf gui.isFFHilighted, AddressOf gui.isRewindHilighted, AddressOf gui.isPlayHilighted, AddressOf gui.isRecordHilighted}
        For Each isHighlighted As Func(Of Boolean) In leftOrder
            raise(aForm, "OnKeyDown", New Forms.KeyEventArgs(Forms.Keys.Left))
            Assert.True(isHighlighted())
        Next
        raise(aForm, "OnKeyDown", New Forms.KeyEventArgs(Forms.Keys.Enter))
        Assert.True(gui.isRecording())
        Assert.True(gui.isRecordHilighted())
        raise(aForm, "OnKeyDown", New Forms.KeyEventArgs(Forms.Keys.Enter))
        Assert.False(gui.isRecording())
        aForm.Close()
    End Sub

    <Fact>
    Public Sub aSkinWithoutItsCfgIsRejectedWithThePath()
        Dim appPath As String = newAppFolder()
        Dim e As Exception = Assert.Throws(Of Exception)(Sub() Call New Skin().loadSkinConfiguration(appPath, "Missing"))
        Assert.Contains(Path.Combine(appPath, "Skins", "Missing", "Missing.cfg"), e.Message)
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
        aForm.getThumbPictureBox.Left = 0
        click(aForm.getPlayPictureBox)
        Assert.True(gui.isPlaying())
        Dim waited As Integer = 0
        While gui.isPlaying() And waited < 100
            pump(100)
            waited = waited + 1
        End While
        Assert.StartsWith("Stopped 00:02 / 00:02", aForm.getStatusLabel.Text)
        Assert.Same(aForm.getSkin.playButtonUpImage, aForm.getPlayPictureBox.Image)
        aForm.Close()
    End Sub

End Class
