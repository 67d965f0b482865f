Imports System.IO
Imports System.Threading
Imports OpenNETCF
Imports OpenNETCF.Windows.Forms
Imports welrolix.base.TapeInterface

Public Class TapeGUI

#Region "constants"

    Private Const GWL_WNDPROC As Integer = -4
    Private Const MM_WOM_OPEN As Integer = &H3BB      ' waveform-audio output events
    Private Const MM_WOM_CLOSE As Integer = &H3BC
    Private Const MM_WOM_DONE As Integer = &H3BD
    Private Const MM_WIM_OPEN As Integer = &H3BE      ' waveform-audio input events
    Private Const MM_WIM_CLOSE As Integer = &H3BF
    Private Const MM_WIM_DATA As Integer = &H3C0

#End Region

#Region "dll functions"

    ''' <summary>
    ''' Returns the free space for the given directory as a native integer; getFreeAudioDiskSpace
    ''' converts it with ToInt32, and that result is compared directly with minimumFreeDiskSpace, so
    ''' both are in whatever units this function reports.
    ''' </summary>
    Private Declare Function getFreeDiskSpaceForDirectory Lib "rcdrce.dll" (ByVal audioPath As String) As IntPtr

    Declare Function CallWindowProc Lib "coredll" Alias "CallWindowProcW" (ByVal lpPrevWndFunc As Long, ByVal hWnd As Long, ByVal Msg As Long, ByVal wParam As Long, ByVal lParam As Long) As Long
    Declare Function SetWindowLong Lib "coredll" Alias "SetWindowLongW" (ByVal hWnd As Long, ByVal nIndex As Long, ByVal dwNewLong As Long) As Long
    Declare Function CreateCompatibleBitmap Lib "coredll" (ByVal hdc As Long, ByVal nWidth As Long, ByVal nHeight As Long) As Long
    Declare Function Rectangle Lib "coredll" (ByVal hdc As Long, ByVal X1 As Long, ByVal Y1 As Long, ByVal X2 As Long, ByVal Y2 As Long) As Long
    Declare Function CreateCompatibleDC Lib "coredll" (ByVal hdc As Long) As Long
    Declare Function BitBlt Lib "coredll" (ByVal hDestDC As Long, ByVal X As Long, ByVal Y As Long, ByVal nWidth As Long, ByVal nHeight As Long, ByVal hSrcDC As Long, ByVal xSrc As Long, ByVal ySrc As Long, ByVal dwRop As Long) As Long
    Declare Function SelectObject Lib "coredll" (ByVal hdc As Long, ByVal hObject As Long) As Long
    Declare Function SystemIdleTimerReset Lib "coredll" () As Long
    Declare Function SetForegroundWindow Lib "coredll" (ByVal hWnd As Long) As Long
    Declare Function GetForegroundWindow Lib "coredll" () As Long
    Declare Function CreateMutex Lib "coredll" Alias "CreateMutexW" (ByVal lpMutexAttributes As Long, ByVal bInitialOwner As Long, ByVal lpName As String) As Long
    Declare Function GetLastError Lib "coredll" () As Long
    Public Declare Function SendFileToWebServer Lib "rcdrce.dll" (ByVal server As String, ByVal url As String, ByVal portNumber As IntPtr, ByVal filename As String) As String

    Declare Function CreateDictationTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String, ByVal filename As String, ByVal workType As String, ByVal Descr As String, ByVal PRIORITY As String, ByVal length As String, ByVal fileSize As String, ByVal patientid As String) As IntPtr
    ''' <summary>
    ''' The login, settings and user-creation calls are each followed by a loop that polls
    ''' isTransactionDone every 200 ms, and only then is getErrorMessage read to learn how the
    ''' transaction ended.
    ''' </summary>
    Declare Function LoginTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String) As IntPtr

    Declare Function GetSystemSettingsTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String, ByVal appPath As String) As IntPtr
    Public Declare Function CreatePortnexusUserTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal name As String) As IntPtr

    ''' <summary>
    ''' In this class these are called only when useConnectionManager is True, and each method that
    ''' connects disconnects again before it returns.
    ''' </summary>
    Public Declare Function ConnectionMgrConnect Lib "rcdrce.dll" Alias "ConnectionMgrConnect" () As Boolean
    Public Declare Function ConnectionMgrDisconnect Lib "rcdrce.dll" Alias "ConnectionMgrDisconnect" () As Boolean

    Declare Function getPercentDone Lib "rcdrce.dll" () As IntPtr
    ''' <summary>
    ''' getErrorMessage returns a pointer to a UTF-16 string that callers read with
    ''' Marshal.PtrToStringUni; every caller in this class treats an empty string as success.
    ''' </summary>
    Declare Function getErrorMessage Lib "rcdrce.dll" () As IntPtr
    Declare Function isTransactionDone Lib "rcdrce.dll" () As Boolean

#End Region

#Region "member variables"
    Public recordingLevel As Long 'What % has been achieved on a record?(0 - 255)
    ''' <summary>
    ''' Last slider value written into the playing label; emptyRecorder sets it to -1 so the next
    ''' displayPlayingLabel call always sees a change and redraws.
    ''' </summary>
    Public previousSldTapeValue As Long
    Public status As String
    ''' <summary>
    ''' When True, the network methods wrap their work in ConnectionMgrConnect and
    ''' ConnectionMgrDisconnect; the constructor starts it as False.
    ''' </summary>
    Public useConnectionManager As Boolean
    Private aSlider As Slider
    ''' <summary>
    ''' Last meter level handed to displayRecordingLevelImage, kept so an unchanged level does not
    ''' reassign the same image.
    ''' </summary>
    Private previousVolumeLevel As Integer

    Private previousSessionLength As Integer 'Used to increment the length of a stream by the length of a recording session
    Private ImageRecLevel As System.Windows.Forms.PictureBox 'Displays volume
    Private imageTape As System.Windows.Forms.PictureBox 'Displays an animated spinning tape
    Private statusLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' Formatted position last shown while recording; displayRecordingLabel rewrites the label only
    ''' when this string changes, and emptyRecorder resets it to "".
    ''' </summary>
    Private previousOverdubTapeLength As String
    ''' <summary>
    ''' The tape loaded in the recorder, or Nothing when it is empty; most transport methods return
    ''' early when it is Nothing, and emptyRecorder is the place that sets it back to Nothing.
    ''' </summary>
    Private currentTape As Tape
    ''' <summary>
    ''' Filename without its path as last put into the filename text box; emptyRecorder compares it
    ''' with the box to detect that the user typed a new name.
    ''' </summary>
    Private displayFilename As String
    ''' <summary>
    ''' Full path of the file left by the last emptyRecorder, after any renames; sendToSonnet and
    ''' emailIt read it right after emptying the recorder. It is set even when the file was deleted
    ''' for being too short.
    ''' </summary>
    Private audioFileAttachment As String
    Private aTapeFormInterface As TapeFormInterface

    Private PictureBoxRecord As System.Windows.Forms.PictureBox
    Private PictureBoxPlay As System.Windows.Forms.PictureBox
    Private PictureBoxFF As System.Windows.Forms.PictureBox
    Private PictureBoxRewind As System.Windows.Forms.PictureBox
    Private PictureBoxRecordInsert As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Path that sendToSonnet hands to the send queue; sendToSonnetDone deletes this file when the
    ''' native error message is empty.
    ''' </summary>
    Private sendFilename As String
    Private diskFreeSpace As Integer 'used to display warning when user is about to run out of disk space
    ''' <summary>
    ''' Threshold set by pressRecordButton, 3 when GSM recording is configured and 30 otherwise;
    ''' displayTapeSpin refreshes free space on every spin cycle once the reading is at or below it.
    ''' </summary>
    Private minimumFreeDiskSpace As Integer
    Private Bitmap As Long
    Private MemDC As Long
    Private capturePoint As Long
    Private captureValue As Long
    Private RectTop As Long
    Private RectBottom As Long
    Private RectLeft As Long
    Private RectRight As Long
    Private ThumbTop As Long
    Private ThumbBottom As Long
    Private ThumbLeft As Long
    Private ThumbRight As Long
    Private OldThumbTop As Long
    Private OldThumbBottom As Long
    Private OldThumbLeft As Long
    Private OldThumbRight As Long

    Private currentSkinName As String
    Private currentSkinPath As String
    ''' <summary>
    ''' Current frame of the spinning-tape animation; 0 is the still frame set by insertFile and
    ''' emptyRecorder, and spinning cycles through 1 and up.
    ''' </summary>
    Private tapeImageIndex As Integer
    Private backgroundColor As Long
    Private textColor As Long

    Private noTapeImage As System.Drawing.Bitmap
    Private numTapeImages As Integer
    ''' <summary>
    ''' Slot 0 is shown when a tape is inserted and slots 1 to numTapeImages - 1 form the spin
    ''' cycle; setCurrentskin replaces this array with the skin's own.
    ''' </summary>
    Private tapeImages(25) As System.Drawing.Bitmap
    Private tapeX As Integer
    Private tapeY As Integer
    Private tapeWidth As Integer
    Private tapeHeight As Integer

    Protected rewindButtonUpImage As System.Drawing.Bitmap
    Protected rewindButtonDownImage As System.Drawing.Bitmap
    Protected ffButtonUpImage As System.Drawing.Bitmap
    Protected ffButtonDownImage As System.Drawing.Bitmap
    Protected playButtonUpImage As System.Drawing.Bitmap
    Protected playButtonDownImage As System.Drawing.Bitmap
    Protected recordInsertButtonUpImage As System.Drawing.Bitmap
    Protected recordInsertButtonDownImage As System.Drawing.Bitmap
    Protected recordButtonUpImage As System.Drawing.Bitmap
    Protected recordButtonDownImage As System.Drawing.Bitmap
    ''' <summary>
    ''' Each Button pairs a picture box with its current image; whether a transport button is up or
    ''' down is read only by comparing that image with the stored up image by reference.
    ''' </summary>
    Protected recordButton As Button
    Protected rewindButton As Button
    Protected ffButton As Button
    Protected playButton As Button
    Protected recordInsertButton As Button

    Private rewindButtonX As Integer
    Private rewindButtonY As Integer
    Private rewindButtonWidth As Integer
    Private rewindButtonHeight As Integer
    Private playButtonX As Integer
    Private playButtonY As Integer
    Private playButtonWidth As Integer
    Private playButtonHeight As Integer
    Private ffButtonX As Integer
    Private ffButtonY As Integer
    Private ffButtonWidth As Integer
    Private ffButtonHeight As Integer
    Private recordInsertButtonX As Integer
    Private recordInsertButtonY As Integer
    Private recordInsertButtonWidth As Integer
    Private recordInsertButtonHeight As Integer
    Private recordButtonX As Integer
    Private recordButtonY As Integer
    Private recordButtonWidth As Integer
    Private recordButtonHeight As Integer

    Private numVolumeImages As Integer
    ''' <summary>
    ''' Level meter frames: index 0 is shown when stopped and higher indices for louder levels;
    ''' displayRecordingLevelImage clamps any index to numVolumeImages - 1.
    ''' </summary>
    Private volumeImages(10) As System.Drawing.Bitmap
    Private volumeImageX As Integer
    Private volumeImageY As Integer
    Private volumeImageWidth As Integer
    Private volumeImageHeight As Integer

    Private sliderBackgroundColor As Integer
    Private sliderButtonImage As String
    Private sliderButtonTapImage As String
    Private sliderButtonWidth As Integer
    Private sliderButtonHeight As Integer

    Private lblSliderX As Integer
    Private lblSliderY As Integer
    Private pbNewX As Integer
    Private pbNewY As Integer
    Private pbCloseX As Integer
    Private pbCloseY As Integer
    Private pbEmailX As Integer
    Private pbEmailY As Integer
    Private labelStatusX As Integer
    Private labelStatusY As Integer

    Private FrameFileInfoTop As Integer
    Private FrameFileInfoLeft As Integer
    Private insertAudioTop As Integer
    Private insertAudioLeft As Integer
    Private bitmapWidth As Long
    Private bitmapHeight As Long
    Private mnuSkins As Menu
    ''' <summary>
    ''' Created on first use by getSendQueue; shutdown stops the queue only when it has already been
    ''' created.
    ''' </summary>
    Private aSendQueue As SendQueue

#End Region

#Region "methods"

    ''' <summary>
    ''' All controls come from the form interface. The buttons are built holding the skin's up
    ''' images, and setCurrentskin then copies the same skin properties into the fields, so every
    ''' up-image check starts True and all transport buttons begin released.
    ''' </summary>
    Public Sub New(ByVal ti As TapeFormInterface)

        Me.aTapeFormInterface = ti
        tapeImageIndex = 0
        Me.previousSessionLength = 0
        Me.status = ""
        Me.ImageRecLevel = ti.getImageRecLevel
        Me.previousOverdubTapeLength = ""
        Me.statusLabel = ti.getStatusLabel
        Me.previousSldTapeValue = 0
        Me.currentTape = Nothing
        Me.imageTape = ti.getImageTape
        Me.useConnectionManager = False

        Me.recordButton = New Button(ti.getRecordPictureBox, ti.getSkin.recordButtonUpImage)
        Me.playButton = New Button(ti.getPlayPictureBox, ti.getSkin.playButtonUpImage)
        ' The record-insert button is bound to the form's stop picture box.
        Me.recordInsertButton = New Button(ti.getStopPictureBox, ti.getSkin.recordInsertButtonUpImage)
        Me.rewindButton = New Button(ti.getRewindPictureBox, ti.getSkin.rewindButtonUpImage)
        Me.ffButton = New Button(ti.getFFPictureBox, ti.getSkin.ffButtonUpImage)
        Me.aSlider = New Slider(ti.getSliderLabel.Width, ti.getSliderLabel.Left, ti.getThumbPictureBox, ti.getSliderLabel)
        Me.setCurrentskin(ti)
        Me.aSendQueue = Nothing
        Me.diskFreeSpace = 0
    End Sub

    ''' <summary>
    ''' Copies the image sets and the up/down button images from the form's skin into the fields. A
    ''' button counts as up only when its image is the exact object stored here, and popupAllButtons
    ''' and the display methods assign images from these fields.
    ''' </summary>
    Public Overridable Sub setCurrentskin(ByVal ti As TapeFormInterface)
        Me.numVolumeImages = ti.getSkin.numVolumeImages
        Me.volumeImages = ti.getSkin.volumeImages

        Me.numTapeImages = ti.getSkin.numTapeImages
        Me.tapeImages = ti.getSkin.tapeImages

        Me.recordButtonUpImage = ti.getSkin.recordButtonUpImage
        Me.recordButtonDownImage = ti.getSkin.recordButtonDownImage

        Me.playButtonUpImage = ti.getSkin.playButtonUpImage
        Me.playButtonDownImage = ti.getSkin.playButtonDownImage

        Me.rewindButtonUpImage = ti.getSkin.rewindButtonUpImage
        Me.rewindButtonDownImage = ti.getSkin.rewindButtonDownImage

        Me.ffButtonUpImage = ti.getSkin.ffButtonUpImage
        Me.ffButtonDownImage = ti.getSkin.ffButtonDownImage

        Me.recordInsertButtonUpImage = ti.getSkin.recordInsertButtonUpImage
        Me.recordInsertButtonDownImage = ti.getSkin.recordInsertButtonDownImage
    End Sub

    ''' <summary>
    ''' Loads maxVolumeImages bitmaps from the given files in order and sets the count that
    ''' displayRecordingLevelImage clamps to; the filename list must hold at least that many
    ''' entries, and the bitmaps go into whatever array setCurrentskin last assigned.
    ''' </summary>
    Public Sub setVolumeImages(ByVal maxVolumeImages As Integer, ByVal ParamArray volumeBitmapFilenames() As String)
        numVolumeImages = maxVolumeImages
        Dim i As Integer
        For i = 0 To maxVolumeImages - 1
            volumeImages(i) = New Drawing.Bitmap(volumeBitmapFilenames(i))
        Next
    End Sub

    ''' <summary>
    ''' Loads the tape animation frames in order: the first file becomes the still frame 0 and the
    ''' rest form the spin cycle used by displayTapeSpin.
    ''' </summary>
    Public Sub setTapeImages(ByVal maxTapeImages As Integer, ByVal ParamArray tapeBitmapFilenames() As String)
        numTapeImages = maxTapeImages
        Dim i As Integer
        For i = 0 To numTapeImages - 1
            tapeImages(i) = New Drawing.Bitmap(tapeBitmapFilenames(i))
        Next
    End Sub

    ''' <summary>
    ''' Writes to the tape picture box fetched from the form interface rather than through the
    ''' imageTape field.
    ''' </summary>
    Public Sub setTapeImage(ByVal aBitmap As Drawing.Bitmap)
        Me.aTapeFormInterface.getImageTape.Image = aBitmap
    End Sub

    ''' <summary>
    ''' This and the following set...ButtonImages methods replace the stored up/down bitmaps; a
    ''' button's state is read by comparing its image with these objects, and popupAllButtons
    ''' reassigns every button from them.
    ''' </summary>
    Public Sub setRecordButtonImages(ByVal recordUpBmpFile As String, ByVal recordDownBmpfile As String)
        recordButtonUpImage = New Drawing.Bitmap(recordUpBmpFile)
        recordButtonDownImage = New Drawing.Bitmap(recordDownBmpfile)
    End Sub

    Public Sub setPlayButtonImages(ByVal playUpBmpFile As String, ByVal playDownBmpfile As String)
        playButtonUpImage = New Drawing.Bitmap(playUpBmpFile)
        playButtonDownImage = New Drawing.Bitmap(playDownBmpfile)
    End Sub

    Public Sub setRewindButtonImages(ByVal rewindUpBmpFile As String, ByVal rewindDownBmpfile As String)
        rewindButtonUpImage = New Drawing.Bitmap(rewindUpBmpFile)
        rewindButtonDownImage = New Drawing.Bitmap(rewindDownBmpfile)
    End Sub

    Public Sub setFFButtonImages(ByVal ffUpBmpFile As String, ByVal ffDownBmpfile As String)
        ffButtonUpImage = New Drawing.Bitmap(ffUpBmpFile)
        ffButtonDownImage = New Drawing.Bitmap(ffDownBmpfile)
    End Sub

    Public Sub setRecordInsertButtonImages(ByVal recordInsertUpBmpFile As String, ByVal recordInsertDownBmpfile As String)
        recordInsertButtonUpImage = New Drawing.Bitmap(recordInsertUpBmpFile)
        recordInsertButtonDownImage = New Drawing.Bitmap(recordInsertDownBmpfile)
    End Sub

    ''' <summary>
    ''' Asks the native library for free space in the audio directory. Any exception yields 1000000,
    ''' far above both minimumFreeDiskSpace settings, so a failed reading never stops a recording.
    ''' </summary>
    Public Function getFreeAudioDiskSpace() As Integer
        Try
            Dim aFreeDiskSpace As IntPtr = getFreeDiskSpaceForDirectory(aTapeFormInterface.getAudioPath)
            getFreeAudioDiskSpace = aFreeDiskSpace.ToInt32
        Catch ex As Exception
            getFreeAudioDiskSpace = 1000000
        End Try
    End Function

    ''' <summary>
    ''' With animation on, each call advances the frame and wraps to 1, skipping the still frame 0:
    ''' with 4 frames the index runs 0, 1, 2, 3, 1, 2, 3. Free space is sampled only when the index
    ''' is 0 or 1, which is once per cycle, or on every call when animation is off because the index
    ''' then stays at 0.
    ''' </summary>
    Public Sub displayTapeSpin()
        If aTapeFormInterface.getIniFile.useAnimation = "Y" Then
            tapeImageIndex = tapeImageIndex + 1
            If (tapeImageIndex > numTapeImages - 1) Then
                tapeImageIndex = 1
            End If
            imageTape.Image = tapeImages(tapeImageIndex)
        End If

        'Protect against loss of audio during recording when the storage card is full.
        If (tapeImageIndex <= 1 And diskFreeSpace > minimumFreeDiskSpace) Then
            ' While the last reading is above the minimum, the reading is refreshed once per spin
            ' cycle.
            diskFreeSpace = getFreeAudioDiskSpace()
        End If
        ' At or below the minimum the reading is refreshed again, and recording stops only when it
        ' falls to 1 or less; a negative reading skips this block. With GSM, minimum 3: a reading
        ' of 2 keeps recording, a reading of 1 calls pressStop and shows the message.
        If (diskFreeSpace >= 0 And diskFreeSpace <= minimumFreeDiskSpace) Then
            If (tapeImageIndex <= 1) Then
                diskFreeSpace = getFreeAudioDiskSpace()
                If (diskFreeSpace >= 0 And diskFreeSpace <= 1) Then
                    pressStop()
                    MsgBox("There is not enough free disk space to continue recording.", MsgBoxStyle.Exclamation, "No Disk Space")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Divides the tape's level by ten to choose a meter image: 57 / 10 gives 5.7, which becomes 6
    ''' when converted to the Long parameter. Negative levels leave the meter as it is and are
    ''' returned unchanged; play treats -1 as the end of playback.
    ''' </summary>
    Public Function displayRecordingLevel() As Integer
        Dim level As Integer = Me.currentTape.getRecordingLevel
        If level >= 0 Then
            displayRecordingLevelImage(level / 10)
        End If
        Return level
    End Function

    Public Function displayPlayingLevel() As Integer
        ' Playback uses the same level reading and meter as recording.
        Return displayRecordingLevel()
    End Function

    Public Sub displayRecordingLabel()
        ' The record-insert button shown down means insert recording; overdubTapeLength uses this
        ' to decide whether the slider follows the end of the tape.
        Dim isInsertAudio As Boolean = Not isRecordInsertUpImageDisplayed()

        'Only display the label with its current value if it has changed.
        Dim currentOverdubLength As String
        ' overdubTapeLength also moves the slider, so it runs on every call even when the label is
        ' not rewritten; the label then reads, for example, "Recording 00:12 / 00:15".
        currentOverdubLength = Me.overdubTapeLength(currentTape, isInsertAudio)
        If previousOverdubTapeLength <> currentOverdubLength Then
            Dim statusCaption As String = currentOverdubLength + " / " + FormatTimeFromSeconds(currentTape.getSeconds)
            If Me.isFrench Then
                statusLabel.Text = "Enregistrement " + statusCaption
            Else
                statusLabel.Text = "Recording " + statusCaption
            End If
            previousOverdubTapeLength = currentOverdubLength
        End If

    End Sub

    ''' <summary>
    ''' Redraws only when the slider value differs from the last one drawn. A slider at 75 with a
    ''' 200-second tape gives "Playing 01:15 / 03:20"; the word Playing or Ecoute is what isPlaying
    ''' searches for.
    ''' </summary>
    Public Sub displayPlayingLabel(ByVal isInsertAudio As Boolean)
        'Only display the label with its current value if it has changed.
        If previousSldTapeValue <> aSlider.value Then
            Dim currentSliderValue As String = FormatTimeFromSeconds(aSlider.value) + " / " + FormatTimeFromSeconds(currentTape.getSeconds)
            If Me.isFrench Then
                statusLabel.Text = "Ecoute " + currentSliderValue
            Else
                statusLabel.Text = "Playing " + currentSliderValue
            End If
            previousSldTapeValue = aSlider.value
        End If
    End Sub

    ''' <summary>
    ''' Rewritten on every call; the "Rewinding" or "Retour" prefix is what isRewinding searches
    ''' for.
    ''' </summary>
    Public Sub displayRewindLabel()
        Dim timeString As String = FormatTimeFromSeconds(aSlider.value) + " / " + FormatTimeFromSeconds(currentTape.getSeconds)
        If Me.isFrench Then
            statusLabel.Text = "Retour " + timeString
        Else
            statusLabel.Text = "Rewinding " + timeString
        End If
    End Sub

    ''' <summary>
    ''' Rewritten on every call; the "Forwarding" or "Avance" prefix is what isForwarding searches
    ''' for.
    ''' </summary>
    Public Sub displayFastForwardLabel()
        Dim timeString As String = FormatTimeFromSeconds(aSlider.value) + " / " + FormatTimeFromSeconds(currentTape.getSeconds)
        If Me.isFrench Then
            statusLabel.Text = "Avance rapide " + timeString
        Else
            statusLabel.Text = "Forwarding " + timeString
        End If
    End Sub

    ''' <summary>
    ''' The status label text serves as the transport state: when it contains "Recording" or
    ''' "Enregistrement", the tape's recording buffers are flushed before it is stopped. InStr
    ''' returns a position and any nonzero result counts as true. All buttons are then released.
    ''' </summary>
    Public Sub pressStop()
        If (InStr(1, getStatusLabelText, "Recording") Or InStr(1, getStatusLabelText, "Enregistrement")) Then
            currentTape.flushRecordingBuffers()
        End If
        If currentTape IsNot Nothing Then
            currentTape.StopIt()
        End If
        Me.popupAllButtons()
    End Sub

    ''' <summary>
    ''' Stops the tape, copies its position into the slider and shows "Stopped mm:ss / mm:ss"; with
    ''' no tape the total stays 0 and shows 00:00. Clearing lockToMax ends the slider's following of
    ''' a recording's end, and every button gets its up image while the meter returns to frame 0.
    ''' </summary>
    Public Sub popupAllButtons()
        Dim tapeLength As Long
        If currentTape IsNot Nothing Then
            currentTape.StopIt()
            Me.aSlider.setValue(currentTape.getPosition)
            tapeLength = currentTape.getSeconds
        End If
        Me.aSlider.lockToMax = False

        Dim timeString As String = FormatTimeFromSeconds(aSlider.value) + " / " + FormatTimeFromSeconds(tapeLength)
        If Me.isFrench Then
            Me.setStatusLabelText("Arrêt " + timeString)
        Else
            Me.setStatusLabelText("Stopped " + timeString)
        End If

        Me.displayPlayUpImage()
        Me.displayFFUpImage()
        Me.displayRewindUpImage()
        Me.displayRecordUpImage()
        Me.displayRecordInsertUpImage()
        aTapeFormInterface.getImageRecLevel.Image = Me.volumeImages(0)
    End Sub

    ''' <summary>
    ''' Moves the slider to the tape's position as reported by getTapePosition, the same reading
    ''' rewind and forward use.
    ''' </summary>
    Public Sub updateSliderValueToCurrentPosition(ByVal aTape As Tape)
        aSlider.setValue(aTape.getTapePosition)
    End Sub

    ''' <summary>
    ''' Each call asks the tape to rewind, passing the form's window handle, then copies the new
    ''' position into the slider and the label. Reaching position 0 stops the tape and releases
    ''' every button.
    ''' </summary>
    Public Sub rewind()
        If currentTape IsNot Nothing Then
            currentTape.rewind(Me.aTapeFormInterface.getHwnd)
            aSlider.setValue(currentTape.getTapePosition)
            displayRewindLabel()
            If aSlider.value = 0 Then
                pressStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each call asks the tape to fast-forward and updates the slider and label; when the slider
    ''' equals the tape length, for example 180 of 180 seconds, the tape is stopped and the buttons
    ''' released.
    ''' </summary>
    Public Sub forward()
        If currentTape IsNot Nothing Then
            currentTape.fastForward(Me.aTapeFormInterface.getHwnd)
            aSlider.setValue(currentTape.getTapePosition)
            displayFastForwardLabel()
            If aSlider.value = currentTape.getSeconds Then
                Me.pressStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' One playback update: sync the slider from the tape, advance the spin and disk check, then
    ''' update meter and label. A level of -1 from the tape stops everything and returns False,
    ''' otherwise True, so a caller repeating this can end on False.
    ''' </summary>
    Public Function play() As Boolean
        aSlider.setValue(currentTape.getPosition)
        Me.displayTapeSpin()
        Dim level As Integer = Me.displayPlayingLevel()
        Me.displayPlayingLabel(False)
        If level = -1 Then
            pressStop()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Acts only when a tape is loaded: stops it, then emptyRecorder saves its metadata, renames or
    ''' deletes the file as needed and clears the form.
    ''' </summary>
    Public Sub close()
        If currentTape IsNot Nothing Then
            pressStop()
            emptyRecorder()
        End If
    End Sub

    ''' <summary>
    ''' Record toggle. The audio directory must exist. If insert recording is active the press only
    ''' stops. Otherwise the free-space reading and threshold are refreshed; an up record button
    ''' starts recording, creating a blank tape first when the recorder is empty, and a down button
    ''' is released and stopped.
    ''' </summary>
    Public Sub pressRecordButton()
        If (Directory.Exists(Me.aTapeFormInterface.getAudioPath) = False) Then
            MessageBox.Show("The directory " + Me.aTapeFormInterface.getAudioPath + " does not exist." + vbCrLf + "This is where audio will be stored. Please check the audio setting.")
            Exit Sub
        End If
        If Not isRecordInsertUpImageDisplayed() Then
            Me.pressStop()
        Else
            diskFreeSpace = getFreeAudioDiskSpace()
            If (Me.aTapeFormInterface.getIniFile.useGSM = "Y") Then
                minimumFreeDiskSpace = 3
            Else
                minimumFreeDiskSpace = 30
            End If
            If (isRecordUpImageDisplayed()) Then
                If (Me.currentTape Is Nothing) Then
                    insertFile("")
                End If
                ' pressStop ends any playback and releases every button through popupAllButtons,
                ' so the down image is set only after recording has started.
                Me.pressStop()
                Me.RecordIt()
                Me.displayRecordDownImage()
            Else
                Me.displayRecordUpImage()
                Me.pressStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of pressRecordButton for insert recording, without refreshing the free-space reading
    ''' or threshold; if normal recording is active the press only stops.
    ''' </summary>
    Public Sub pressRecordInsertButton()
        If (Directory.Exists(Me.aTapeFormInterface.getAudioPath) = False) Then
            MessageBox.Show("The directory " + Me.aTapeFormInterface.getAudioPath + " does not exist." + vbCrLf + "This is where audio will be stored. Please check the audio setting.")
            Exit Sub
        End If
        If Not isRecordUpImageDisplayed() Then
            Me.pressStop()
            Exit Sub
        End If

        If (isRecordInsertUpImageDisplayed()) Then
            If (Me.currentTape Is Nothing) Then
                Me.insertFile("")
            End If
            Me.pressStop()
            Me.RecordIt()
            Me.displayRecordInsertDownImage()
        Else
            Me.displayRecordInsertUpImage()
            Me.pressStop()
        End If
    End Sub

    ''' <summary>
    ''' Ignored when no tape is loaded. An up play button stops everything, shows the down image and
    ''' starts playback; a down one stops and shows the up image. The down image comes after
    ''' pressStop because pressStop releases every button.
    ''' </summary>
    Public Sub pressPlayButton()
        If Me.currentTape Is Nothing Then
            Exit Sub
        End If

        If (Me.isPlayUpImageDisplayed()) Then
            Me.pressStop()
            Me.displayPlayDownImage()
            Me.playCurrentFile()
        Else
            Me.pressStop()
            Me.displayPlayUpImage()
        End If
    End Sub

    ''' <summary>
    ''' Starts playback with the window handle and the slider; the label gets a bare "Playing " or
    ''' "Ecoute " so isPlaying reports playback before the first play update adds the times.
    ''' </summary>
    Public Sub playCurrentFile()
        If Me.currentTape Is Nothing Then
            Exit Sub
        End If
        Me.currentTape.playIt(Me.aTapeFormInterface.getHwnd, aSlider)
        If Me.isFrench Then
            Me.statusLabel.Text = "Ecoute "
        Else
            Me.statusLabel.Text = "Playing "
        End If
    End Sub

    ''' <summary>
    ''' With rewind up, startRewind stops the tape and sets the "Rewinding" label that isRewinding
    ''' reports, and the down image marks the button pressed; the rewind method then moves the tape
    ''' on each call. A second press shows the record up image and stops, which releases every
    ''' button.
    ''' </summary>
    Public Sub pressRewindButton()
        If (Me.isRewindUpImageDisplayed()) Then
            Me.startRewind()
            Me.displayRewindDownImage()
        Else
            Me.displayRecordUpImage()
            Me.pressStop()
        End If
    End Sub


    ''' <summary>
    ''' Does nothing without a tape; the stop comes before the label change because pressStop writes
    ''' its own "Stopped" text.
    ''' </summary>
    Private Sub startRewind()
        If Me.currentTape Is Nothing Then
            Exit Sub
        End If


        Me.pressStop()

        If Me.isFrench Then
            Me.setStatusLabelText("Retour")
        Else
            Me.setStatusLabelText("Rewinding")
        End If
    End Sub

    ''' <summary>
    ''' With fast-forward up, ffwdCurrentFile stops the tape and sets the "Forwarding" label that
    ''' isForwarding reports; a second press releases and stops.
    ''' </summary>
    Public Sub pressFFButton()
        If Me.isFFUpImageDisplayed Then
            Me.ffwdCurrentFile()
            Me.displayFFDownImage()
        Else
            Me.displayFFUpImage()
            Me.pressStop()
        End If
    End Sub

    Public Sub ffwdCurrentFile()
        If Me.currentTape Is Nothing Then
            Exit Sub
        End If

        Me.pressStop()
        If Me.isFrench Then
            Me.setStatusLabelText("Avance rapide")
        Else
            Me.setStatusLabelText("Forwarding")
        End If
    End Sub

    ''' <summary>
    ''' Every state check below uses Is, a reference comparison, so two separately loaded bitmaps of
    ''' the same picture count as different images.
    ''' </summary>
    Protected Overridable Function isRecordUpImageDisplayed() As Boolean
        Return Me.recordButton.Image Is Me.recordButtonUpImage
    End Function

    Protected Overridable Function isRecordInsertUpImageDisplayed() As Boolean
        Return Me.recordInsertButton.Image Is Me.recordInsertButtonUpImage
    End Function

    Protected Overridable Sub displayRecordUpImage()
        Me.recordButton.Image = Me.recordButtonUpImage
    End Sub

    Protected Overridable Sub displayRecordDownImage()
        Me.recordButton.Image = Me.recordButtonDownImage
    End Sub

    Protected Overridable Sub displayRecordInsertDownImage()
        Me.recordInsertButton.Image = Me.recordInsertButtonDownImage
    End Sub

    Protected Overridable Function isPlayUpImageDisplayed() As Boolean
        Return Me.playButton.Image Is Me.playButtonUpImage
    End Function

    Protected Overridable Sub displayPlayUpImage()
        Me.playButton.Image = Me.playButtonUpImage
    End Sub

    Protected Overridable Sub displayPlayDownImage()
        Me.playButton.Image = Me.playButtonDownImage
    End Sub

    Protected Overridable Function isRewindUpImageDisplayed() As Boolean
        Return Me.rewindButton.Image Is Me.rewindButtonUpImage
    End Function

    Protected Overridable Sub displayRewindUpImage()
        Me.rewindButton.Image = Me.rewindButtonUpImage
    End Sub

    Protected Overridable Sub displayRewindDownImage()
        Me.rewindButton.Image = Me.rewindButtonDownImage
    End Sub

    Protected Overridable Function isFFUpImageDisplayed() As Boolean
        Return Me.ffButton.Image Is Me.ffButtonUpImage
    End Function

    Protected Overridable Sub displayFFUpImage()
        Me.ffButton.Image = Me.ffButtonUpImage
    End Sub

    Protected Overridable Sub displayFFDownImage()
        Me.ffButton.Image = Me.ffButtonDownImage
    End Sub

    Protected Overridable Sub displayRecordInsertUpImage()
        Me.recordInsertButton.Image = Me.recordInsertButtonUpImage
    End Sub

    ''' <summary>
    ''' The label and control accessors below fetch from the form on every call; callers test
    ''' several of them for Nothing before use.
    ''' </summary>
    Private Sub setStatusLabelText(ByVal aString As String)
        Me.aTapeFormInterface.getStatusLabel.Text = aString
    End Sub

    Private Function getStatusLabelText() As String
        Return Me.aTapeFormInterface.getStatusLabel.Text
    End Function

    Private Function getComboPriority() As ComboBox
        Return Me.aTapeFormInterface.getComboPriority
    End Function

    Private Function getComboChargeCode() As ComboBox
        Return Me.aTapeFormInterface.getComboChargeCode
    End Function

    Private Function getComboPatientID() As ComboBox
        Return Me.aTapeFormInterface.getComboPatientID
    End Function

    Private Function getTextBoxPatientID() As TextBox
        Return Me.aTapeFormInterface.getTextBoxPatientID
    End Function

    Private Function getComboWorkType() As ComboBox
        Return Me.aTapeFormInterface.getComboWorkType
    End Function

    Private Function getComboPatientName() As ComboBox
        Return Me.aTapeFormInterface.getComboPatientName
    End Function

    Private Function getTextDescription() As TextBox
        Return Me.aTapeFormInterface.getTextDescription
    End Function

    Private Function getTextFilename() As TextBox
        Return Me.aTapeFormInterface.getTextFilename
    End Function

    Private Function getLabelFilename() As Label
        Return Me.aTapeFormInterface.getLabelFilename
    End Function

    ''' <summary>
    ''' Loads a tape. With one already loaded the user is asked first: No leaves everything
    ''' unchanged, Yes saves and clears it through emptyRecorder. An empty filename starts a new
    ''' recording in the audio path with defaults from the settings; otherwise the named .wav file
    ''' is opened and its stored fields fill the form.
    ''' </summary>
    Public Sub insertFile(ByVal aFilename As String)
        Dim answer As Long, priorityIndex As Long

        If Not (currentTape Is Nothing) Then
            answer = MsgBox("Do you want to close the current file?", MsgBoxStyle.YesNo, "File in Progress")
            If (answer = MsgBoxResult.No) Then
                Exit Sub
            End If
            emptyRecorder()
        End If

        If aFilename = "" Then
            currentTape = New Tape(aTapeFormInterface.getIniFile.defaultAuthor, aTapeFormInterface.getAudioPath, aTapeFormInterface.getIniFile.useGSM = "Y")
            Me.getComboWorkType.Text = aTapeFormInterface.getIniFile.defaultWorkType
            ' The DMS configuration sets the patient to "Public" and falls back to the "Mobile"
            ' work type when no default exists.
            If (aTapeFormInterface.getIniFile().isDMSVersion()) Then
                Me.getComboPatientID.Text = "Public"
                If (Me.getComboWorkType.Text = "") Then
                    Me.getComboWorkType.Text = "Mobile"
                End If
            Else
                Me.getComboPatientID.Text = ""
            End If
            ' The description box is cleared only when no patient list file exists in the
            ' application path.
            If Not (File.Exists(aTapeFormInterface.getAppPath + "\patient.ini")) Then
                getTextDescription().Text = ""
            End If
            displayFilename = currentTape.filenameOnly
            If getTextFilename() IsNot Nothing Then
                getTextFilename().Text = displayFilename
            End If
            If (getComboPriority() IsNot Nothing) Then
                ' A new tape selects the second priority entry, and only when the list holds at
                ' least two.
                If getComboPriority().Items.Count >= 2 Then
                    getComboPriority.SelectedIndex = 1
                End If
            End If
        Else
            'Open an existing .WAV file.
            currentTape = New Tape(aFilename)
            Dim theWorkType As String = currentTape.getWorkType()
            Me.getComboWorkType().Text = theWorkType
            Dim workTypeIndex As Integer = Me.getComboWorkType.Items.IndexOf(theWorkType)
            ' IndexOf gives -1 when the stored work type is not among the items, leaving no item
            ' selected.
            Me.getComboWorkType.SelectedIndex = workTypeIndex
            Me.getComboPatientID.Text = currentTape.getPatientID()
            If Not getTextBoxPatientID() Is Nothing Then
                If getTextBoxPatientID().Visible Then
                    getTextBoxPatientID().Text = currentTape.getPatientID
                End If
            End If
            getTextDescription().Text = currentTape.getDescription()
            ' The slider spans the whole file and is placed at its end.
            aSlider.setSliderMax(currentTape.getSeconds)
            aSlider.setValue(aSlider.max)
            priorityIndex = currentTape.getPriority()
            If (getComboPriority() IsNot Nothing) Then
                ' The stored priority is 1-based: priority 2 selects item index 1, while 0 or a
                ' value beyond the item count leaves the selection as it is.
                If (priorityIndex > 0 And priorityIndex <= getComboPriority.Items.Count) Then
                    getComboPriority.SelectedIndex = priorityIndex - 1
                End If
            End If
            If (getComboPatientName() IsNot Nothing) Then
                If (getComboPatientName().Visible) Then
                    getComboPatientName().Text = currentTape.getDescription()
                End If
            End If
            displayFilename = currentTape.filenameOnly
            If Not getTextFilename() Is Nothing Then
                getTextFilename().Text = displayFilename
            End If
        End If

        ' Shows the still frame and restarts the animation from it; only an opened file gets
        ' popupAllButtons, which also syncs the slider and shows the stopped label.
        setTapeImage(tapeImages(0))
        tapeImageIndex = 0
        If (aFilename <> "") Then
            popupAllButtons()
        End If
    End Sub

    ''' <summary>
    ''' Saves and unloads the current tape, then clears the form. The metadata is built as
    ''' semicolon-ended key=value pairs followed by the description, for example
    ''' "Priority=High;WorkType=Letter;PatientID=P7;Chest pain", and stored with SetTapeText before
    ''' the tape is closed.
    ''' </summary>
    Public Sub emptyRecorder()
        setTapeImage(aTapeFormInterface.getSkin.noTapeImage)
        tapeImageIndex = 0
        ' popupAllButtons stops the tape before its length is read and it is closed below.
        Me.popupAllButtons()

        If Not currentTape Is Nothing Then
            Dim aFileLength As Long
            Dim aTapeText As String
            If Not (getComboPriority() Is Nothing) Then
                aTapeText = "Priority=" + getComboPriority().Text + ";"
            Else
                aTapeText = ""
            End If
            ' The Context pair is added only when isDictaPDAVersion reports True.
            If aTapeFormInterface.getIniFile().isDictaPDAVersion() Then
                aTapeText = aTapeText + "Context=" + aTapeFormInterface.getIniFile().context + ";"
            End If
            If (Not aTapeFormInterface.getComboChargeCode() Is Nothing) Then
                ' The charge code is added only when its box is visible and an item is actually
                ' selected.
                If (aTapeFormInterface.getComboChargeCode().Visible And getComboChargeCode().SelectedIndex >= 0) Then
                    Dim chargeCode As String = getComboChargeCode.Text
                    aTapeText = aTapeText + "ccodeKey=" + chargeCode + ";"
                End If
            End If
            ' An empty work type falls back to the default from the settings.
            If (getComboWorkType().Text = "") Then
                aTapeText = aTapeText + "WorkType=" + Trim(aTapeFormInterface.getIniFile().defaultWorkType) + ";"
            Else
                aTapeText = aTapeText + "WorkType=" + Trim(getComboWorkType.Text) + ";"
            End If
            ' A patient ID text box, when present, is used instead of the patient ID combo.
            If Not getTextBoxPatientID() Is Nothing Then
                aTapeText = aTapeText + "PatientID=" + Trim(getTextBoxPatientID.Text) + ";"
            Else
                aTapeText = aTapeText + "PatientID=" + Trim(getComboPatientID.Text) + ";"
            End If
            Dim description As String = Nothing


            'Retrieve patient name or description from the UI widgets.
            If Not getComboPatientName() Is Nothing Then
                If getComboPatientName.Visible Then
                    If Not getComboPatientName() Is Nothing Then
                        If Len(Trim(getComboPatientName.Text)) > 0 Then
                            description = Trim(getComboPatientName.Text)
                        End If
                    End If
                End If
            End If
            If (description Is Nothing And Not getTextDescription() Is Nothing) Then
                If Len(Trim(getTextDescription.Text)) > 0 Then
                    description = Trim(getTextDescription.Text)
                End If
            End If

            'Now UI updates have been stored in the tape. Write them to a .WAV file.
            If Not description Is Nothing Then
                aTapeText = aTapeText + description
            End If
            currentTape.SetTapeText(aTapeText)
            ' Priority is stored on the tape through setPriority as well as in the text.
            Me.setPriorityFromSelectedPriority()
            ' Length is captured before Close; one second or less counts as an empty recording
            ' below.
            aFileLength = currentTape.getSeconds()
            currentTape.Close()

            If Not getTextFilename() Is Nothing Then
                ' A filename the user edited is applied by moving the file within the audio path:
                ' ".wav" is appended when the name lacks it, so "visit3" becomes "visit3.wav", and
                ' the tape takes the new path.
                If displayFilename <> Trim(getTextFilename.Text) Then
                    displayFilename = Trim(getTextFilename.Text)
                    If InStr(displayFilename, ".wav") = 0 Then
                        displayFilename = displayFilename + ".wav"
                    End If
                    Dim newFilename As String = aTapeFormInterface.getAudioPath + "\" + displayFilename
                    File.Move(currentTape.filename, newFilename)
                    currentTape.setFilename(newFilename)
                End If
            End If

            'If the tape is empty there is no reason to save it
            If aFileLength <= 1 Then
                File.Delete(currentTape.filename)
            End If

            ' The patient ID is appended only for recordings longer than one second and only when
            ' the filename does not already contain "_" plus that ID. Mid drops the last four
            ' characters before appending: "d123.wav" with ID "P7" becomes "d123_P7.wav".
            If (aTapeFormInterface.getIniFile.appendPatientID = "Y") And (Trim(getComboPatientID().Text) <> "") And (aFileLength > 1) Then
                'Rename the .wav file so that the patient ID is part of the filename.
                If (InStr(1, currentTape.filename, "_" + Trim(getComboPatientID.Text)) = 0) Then
                    Dim newLen As Integer = Len(currentTape.filename) - 4
                    Dim newFilename As String = Mid(currentTape.filename, 1, newLen) + "_" + Trim(getComboPatientID.Text) + ".wav"
                    File.Move(currentTape.filename, newFilename)
                    currentTape.setFilename(newFilename)
                End If
            End If
            ' Recorded even when the file was deleted above; sendToSonnet checks File.Exists on it
            ' before queueing.
            audioFileAttachment = currentTape.filename

            'Back up the .WAV file if required.
            If aTapeFormInterface.getIniFile.backupFiles = "Y" And aFileLength > 1 Then
                backupTape(currentTape)
            End If


            currentTape.Close()
        End If

        ' The form is cleared so the next tape starts blank.
        displayFilename = ""
        Me.getComboPatientID.Text = ""
        getTextDescription().Text = ""
        If (getComboPatientName() IsNot Nothing) Then
            If (getComboPatientName.Visible) Then
                getComboPatientName.Text = ""
            End If
        End If
        If Not getTextBoxPatientID() Is Nothing Then
            getTextBoxPatientID().Text = ""
        End If
        ' A non-empty work type becomes the default in the settings, so the next blank tape
        ' created by insertFile starts with it.
        If (Me.getComboWorkType().Text <> "") Then
            aTapeFormInterface.getIniFile.defaultWorkType = Me.getComboWorkType.Text
        End If
        Me.getComboWorkType.Text = ""
        Me.getComboWorkType.SelectedIndex = -1
        If (getComboPriority() IsNot Nothing) Then
            getComboPriority.SelectedIndex = -1
        End If
        If Not getTextFilename() Is Nothing Then
            getTextFilename().Text = displayFilename
        End If
        If Me.isFrench Then
            Me.setStatusLabelText("Arrêt")
        Else
            Me.setStatusLabelText("Stopped")
        End If
        ' The slider is zeroed before its maximum is; -1 in previousSldTapeValue forces the next
        ' playing label to redraw, and Nothing in currentTape marks the recorder empty.
        aSlider.setValue(0)
        aSlider.setSliderMax(0)
        previousOverdubTapeLength = ""
        previousSldTapeValue = -1
        currentTape = Nothing
    End Sub

    ''' <summary>
    ''' Copies the file into the backup directory, creating it when missing and overwriting a backup
    ''' of the same name. A failed copy only shows a message; pruning still runs afterwards.
    ''' </summary>
    Public Sub backupTape(ByVal aTape As Tape)
        'Make a backup of the file.
        Try
            If Not Directory.Exists(aTapeFormInterface.getIniFile.getBackupDir) Then
                Directory.CreateDirectory(aTapeFormInterface.getIniFile.getBackupDir)
            End If
            Dim backupFilename As String = aTapeFormInterface.getIniFile.getBackupDir + "\" + System.IO.Path.GetFileName(aTape.filename)
            File.Copy(aTape.filename, backupFilename, True)
        Catch e As Exception
            MessageBox.Show("Could not make a backup." + vbCrLf + e.Message, "Backup Error")
        End Try
        'Now delete files that are more than a certain number of days old.
        Dim searchPattern As String = "*.wav"
        Dim fileNames() As String
        Dim aFilename As String
        Dim backupLimitInDays As Integer
        ' The limit comes from backupDays: a non-numeric value gives 3 and zero or less gives 1.
        ' With a limit of 2, a file created 2 days 5 hours ago has Days = 2 and is deleted, while
        ' one 1 day 23 hours old is kept.
        If IsNumeric(aTapeFormInterface.getIniFile.backupDays) Then
            backupLimitInDays = aTapeFormInterface.getIniFile.backupDays
        Else
            backupLimitInDays = 3
        End If
        If (backupLimitInDays <= 0) Then
            backupLimitInDays = 1
        End If
        fileNames = Directory.GetFiles(aTapeFormInterface.getIniFile.getBackupDir(), searchPattern)
        Dim aFileInfo As FileInfo
        Dim difference As System.TimeSpan
        Dim nowDateTime As DateTime
        For Each aFilename In fileNames
            ' Errors on a single file are ignored so the remaining files are still checked.
            Try
                aFileInfo = New FileInfo(aFilename)
                nowDateTime = DateTime.Now
                difference = nowDateTime.Subtract(aFileInfo.CreationTime)
                If difference.Days >= backupLimitInDays Then
                    File.Delete(aFilename)
                End If
            Catch e As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Starts recording on the current tape and sets the label that isRecording and pressStop
    ''' search for. lockToMax and previousSessionLength are reset even without a tape, so
    ''' IncrementalChangeOnRecordingSessionLength counts from the start of this session.
    ''' </summary>
    Public Sub RecordIt()
        If Not (currentTape Is Nothing) Then
            currentTape.RecordIt(Me.aTapeFormInterface.getHwnd)

            If Me.isFrench Then
                Me.aTapeFormInterface.getStatusLabel.Text = "Enregistrement"
            Else
                Me.aTapeFormInterface.getStatusLabel.Text = "Recording"
            End If
        End If

        Me.aSlider.lockToMax = False
        Me.previousSessionLength = 0
    End Sub

    ''' <summary>
    ''' These state queries search the status label for the word in either language; the InStr
    ''' positions are combined with Or and any nonzero result becomes True, so the word anywhere in
    ''' the label counts.
    ''' </summary>
    Public Function isRecording() As Boolean
        Return (InStr(1, statusLabel.Text, "Recording") Or InStr(1, statusLabel.Text, "Enregistrement"))
    End Function

    Public Function isPlaying() As Boolean
        Return (InStr(1, statusLabel.Text, "Playing") Or InStr(1, statusLabel.Text, "Ecoute"))
    End Function

    Public Function isRewinding() As Boolean
        Return (InStr(1, statusLabel.Text, "Rewinding") Or InStr(1, statusLabel.Text, "Retour"))
    End Function

    Public Function isForwarding() As Boolean
        Return (InStr(1, statusLabel.Text, "Forwarding") Or InStr(1, statusLabel.Text, "Avance"))
    End Function

    ''' <summary>
    ''' Swapping the thumb image marks a drag in progress; isThumbMouseDown reads it back by
    ''' reference comparison.
    ''' </summary>
    Public Sub thumbMouseDown()
        aTapeFormInterface.getThumbPictureBox.Image = aTapeFormInterface.getSkin.sliderButtonTapImage
    End Sub

    Public Sub thumbMouseUp()
        aTapeFormInterface.getThumbPictureBox.Image = aTapeFormInterface.getSkin.sliderButtonImage
    End Sub

    ''' <summary>
    ''' A drag that will move the thumb first stops the tape, then seeks the tape to the new slider
    ''' value and shows "Stopped mm:ss of mm:ss", using "of" in both languages.
    ''' </summary>
    Public Sub thumbMouseMove(ByVal x As Integer)
        If (aSlider.willThumbMove(x)) Then
            Me.pressStop()
            If (aSlider.moveThumb(x)) Then
                If Me.currentTape IsNot Nothing Then
                    Me.currentTape.setTapePosition(aSlider.value)
                End If
                If Me.isFrench Then
                    aTapeFormInterface.getStatusLabel.Text = "Arrêt " + FormatTimeFromSeconds(aSlider.value) + " of " + FormatTimeFromSeconds(aSlider.max)
                Else
                    aTapeFormInterface.getStatusLabel.Text = "Stopped " + FormatTimeFromSeconds(aSlider.value) + " of " + FormatTimeFromSeconds(aSlider.max)
                End If
            End If
        End If
    End Sub

    Public Function isThumbMouseDown() As Boolean
        Return aTapeFormInterface.getThumbPictureBox.Image Is aTapeFormInterface.getSkin.sliderButtonTapImage
    End Function

    ''' <summary>
    ''' Rebuilds the patient lists from patient.ini in the application path, keeping the text typed
    ''' in the boxes across the Clear calls. Column 1 feeds the IDs and column 2 the names in the
    ''' same order, so index n in both lists refers to the same row.
    ''' </summary>
    Public Sub populatePatientList()
        'Populate the lists with patient ID and patient names
        Dim aPatientID As String
        Dim anIniFile As IniFile
        Dim aDescription As String
        Dim aPatientIDWithFocus As String = aTapeFormInterface.getComboPatientID.Text
        Dim aDescriptionWithFocus As String
        If getComboPatientName() IsNot Nothing Then
            aDescriptionWithFocus = aTapeFormInterface.getComboPatientName.Text
        Else
            aDescriptionWithFocus = ""
        End If
        Dim patFilename As String
        patFilename = aTapeFormInterface.getAppPath + "\patient.ini"
        aTapeFormInterface.getComboPatientID.Items.Clear()
        If getComboPatientName() IsNot Nothing Then
            aTapeFormInterface.getComboPatientName.Items.Clear()
        End If

        If File.Exists(patFilename) Then
            anIniFile = New IniFile(patFilename, aTapeFormInterface.getAppPath)
            Dim aColumnList As ColumnList
            Dim columnListArray As ArrayList = anIniFile.getAllColumns()
            For Each aColumnList In columnListArray
                aPatientID = aColumnList.getColumn1
                aTapeFormInterface.getComboPatientID.Items.Add(aPatientID)
                aDescription = aColumnList.getColumn2
                If getComboPatientName() IsNot Nothing Then
                    aTapeFormInterface.getComboPatientName.Items.Add(aDescription)
                End If
            Next
        End If

        ' Restores the typed text; when a patient name combo exists, the description text box is
        ' given the same text.
        aTapeFormInterface.getComboPatientID.Text = aPatientIDWithFocus
        If getComboPatientName() IsNot Nothing Then
            aTapeFormInterface.getComboPatientName.Text = aDescriptionWithFocus
            If Not aTapeFormInterface.getTextBoxDescription() Is Nothing Then
                aTapeFormInterface.getTextBoxDescription.Text = aDescriptionWithFocus
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues the current dictation for sending. Work type, description, patient, priority and the
    ''' slider maximum are read before emptyRecorder clears the form and zeroes the slider, so that
    ''' order must stay. Returns True once the tape is queued.
    ''' </summary>
    Public Function sendToSonnet() As Boolean
        If (Me.currentTape Is Nothing) Then
            MsgDisplayer.Show("A dictation must be in the tape recorder to send it.")
            Return False
        End If

        If (aTapeFormInterface.getIniFile.sonnetServer = "") Then
            MsgDisplayer.Show("The Sonnet settings have not been set." + vbCrLf + "Please set these on the Sonnet tab of the settings notebook.")
            Return False
        End If

        If (aTapeFormInterface.getIniFile.sonnetUserid = "") Then
            MsgDisplayer.Show("A sonnet userid has not been specified." + vbCrLf + "Please set this on the Sonnet tab of the settings notebook.")
            Return False
        End If

        Dim newTape As Tape
        Dim tapeLengthInSeconds As Int32 = aSlider.max
        Dim xfrLengthInBytes As Int32

        'Create tape object to hold tape information
        Dim workType As String
        workType = aTapeFormInterface.getComboWorkType.Text
        If (workType = "") Then
            workType = aTapeFormInterface.getIniFile.defaultWorkType
        End If
        Dim description As String
        description = aTapeFormInterface.getTextDescription.Text
        Dim patientId As String
        patientId = aTapeFormInterface.getComboPatientID.Text
        Dim sonnetPatientPriority As String
        If Not getComboPriority() Is Nothing Then
            ' Priority names map to "1", "2" and "3"; any other text is passed through unchanged,
            ' and a form without a priority list sends "3".
            If aTapeFormInterface.getComboPriority.Text = "High" Then
                sonnetPatientPriority = "1"
            ElseIf aTapeFormInterface.getComboPriority.Text = "Medium" Then
                sonnetPatientPriority = "2"
            ElseIf aTapeFormInterface.getComboPriority.Text = "Low" Then
                sonnetPatientPriority = "3"
            Else
                sonnetPatientPriority = aTapeFormInterface.getComboPriority.Text
            End If
        Else
            sonnetPatientPriority = "3"
        End If

        ' emptyRecorder finalizes the file and sets audioFileAttachment; a recording of one second
        ' or less is deleted there, so the File.Exists check below returns False.
        Me.emptyRecorder()
        Me.sendFilename = audioFileAttachment
        'Verify that file exists
        If (Not File.Exists(Me.sendFilename)) Then
            Return False
        Else
            ' Transfer size is the file length in bytes, passed with the length in seconds to the
            ' queued tape.
            xfrLengthInBytes = CType((New FileInfo(Me.sendFilename)).Length, Integer)
        End If

        'Create tape object
        newTape = New Tape(Me.sendFilename, workType, description, sonnetPatientPriority, tapeLengthInSeconds, xfrLengthInBytes, patientId)

        'Add tape object to queue for transparent queueing
        Me.getSendQueue.add(newTape)

        Return True

    End Function

    ''' <summary>
    ''' Creates the queue on first use, given this instance; every queue method below goes through
    ''' this accessor.
    ''' </summary>
    Public Function getSendQueue() As SendQueue
        If (Me.aSendQueue Is Nothing) Then
            Me.aSendQueue = New SendQueue(Me)
        End If
        Return Me.aSendQueue
    End Function

    Public Function getSendQueueEntries() As Array
        Return Me.getSendQueue.getSendQueueEntries()
    End Function

    Public Function hasSendQueueEntries() As Boolean
        Return Me.getSendQueueEntries.Length > 0
    End Function

    Public Sub suspendSendQueue()
        Me.getSendQueue.suspend()
    End Sub

    Public Sub continueSendQueue()
        Me.getSendQueue.[continue]()
    End Sub

    ''' <summary>
    ''' Either control may be Nothing and is then skipped; the bar takes the queue's percent
    ''' directly.
    ''' </summary>
    Public Sub updateSendProgress(ByVal sendStatus As Label, ByVal progBar As ProgressBar)
        If (sendStatus IsNot Nothing) Then
            sendStatus.Text = Me.getSendQueue.getSendStatusText()
        End If
        If (progBar IsNot Nothing) Then
            progBar.Value = Me.getSendQueue.getProgressPercent
        End If
    End Sub

    Public Function isSending() As Boolean
        Return Me.getSendQueue.isQueueSending()
    End Function

    Public Sub sendTheQueue()
        Me.getSendQueue().sendTheQueue()
    End Sub


    ''' <summary>
    ''' Reads the entry in progress under the queue's SyncRoot lock, and the Return inside SyncLock
    ''' releases it. No entry in progress gives False; otherwise the full paths must match exactly.
    ''' </summary>
    Public Function isFileBeingSent(ByVal aFilename As String)
        Dim result As Boolean = False
        SyncLock Me.getSendQueue.SyncRoot
            If Me.getSendQueue.queueEntryInProgress Is Nothing Then
                Return False
            End If
            result = Me.getSendQueue.queueEntryInProgress.aTape.filename.Equals(aFilename)
        End SyncLock
        Return result
    End Function

    Public Function isFileInSendQueue(ByVal aFilename As String) As Boolean
        Return Me.getSendQueue.containsFile(aFilename)
    End Function

    ''' <summary>
    ''' Restores the cursor, disconnects when configured, then reads the native error message: a
    ''' message is shown, while an empty one means success and the local copy of the sent file is
    ''' deleted.
    ''' </summary>
    Public Sub sendToSonnetDone()
        Cursor.Current = Cursors.Default

        If Me.useConnectionManager Then
            ConnectionMgrDisconnect()
        End If

        Dim errorMessage As String = Runtime.InteropServices.Marshal.PtrToStringUni(getErrorMessage)
        If errorMessage <> "" Then
            MsgDisplayer.Show(errorMessage)
        Else
            If sendFilename <> "" Then
                File.Delete(sendFilename)
            End If
        End If
        If (Me.isFrench) Then
            Me.setStatusLabelText("Arrêt")
        Else
            Me.setStatusLabelText("Stopped")
        End If
    End Sub

    Public Sub displayMessage(ByVal aMessage As String)
        MsgDisplayer.Show(aMessage)
    End Sub

    Public Sub displayInformation(ByVal aMessage As String)
        MsgDisplayer.ShowInformation(aMessage)
    End Sub

    ''' <summary>
    ''' Finalizes the tape with emptyRecorder, then starts the mail program with -TO, -SUBJECT,
    ''' -BODY and -ATTACH arguments, each value wrapped in double quotes, such as -SUBJECT
    ''' "Dictation".
    ''' </summary>
    Public Sub emailIt()
        If currentTape Is Nothing Then
            MessageBox.Show("A tape must be in the player to email it.")
            Exit Sub
        End If
        Dim attachmentString, emailTo, emailSubject, emailBody As String
        Dim tapeFileToEmail As String

        Me.emptyRecorder()
        tapeFileToEmail = audioFileAttachment

        Dim arguments As String
        Const q = """"c

        emailTo = "-TO " + q + aTapeFormInterface.getIniFile.emailTo + q
        emailSubject = "-SUBJECT " + q + aTapeFormInterface.getIniFile.emailSubject + q
        emailBody = "-BODY " + q + aTapeFormInterface.getIniFile.emailBody + q
        attachmentString = "-ATTACH " + q + tapeFileToEmail + q
        arguments = emailTo + " " + emailSubject + " " + emailBody + " " + attachmentString

        OpenNETCF.Diagnostics.Process.Start("tmail.exe", arguments)
    End Sub

    ''' <summary>
    ''' Configurations other than DMS always count as registered; DMS asks the register object.
    ''' </summary>
    Public Function isRegistered() As Boolean
        If Not aTapeFormInterface.getIniFile.isDMSVersion Then
            Return True
        End If
        Dim aRegister As OpusRegister = New OpusRegister
        Return aRegister.isDeviceRegistered
    End Function

    ''' <summary>
    ''' DMS is never a demo; any other configuration is a demo until its period has expired.
    ''' </summary>
    Public Function isDemo() As Boolean
        If aTapeFormInterface.getIniFile.isDMSVersion Then
            Return False
        End If
        Dim aRegister As OpusRegister = New OpusRegister
        Return Not aRegister.hasDemoPeriodExpired()
    End Function


    ''' <summary>
    ''' Blocking login. The port text is converted with CType, so non-numeric text throws. The poll
    ''' loop sleeps 200 ms at a time on the calling thread. On success the system settings are
    ''' fetched for the application path and worktype.ini and priority.ini are reloaded when
    ''' present. Returns True when the error message is empty.
    ''' </summary>
    Public Function isLoginSuccessful(ByVal server As String, ByVal port As String, ByVal userid As String, ByVal password As String) As Boolean
        Dim errorMessage As String
        Cursor.Current = Cursors.WaitCursor
        Dim connectionMgrSuccess As Boolean = True

        If Me.useConnectionManager Then
            connectionMgrSuccess = ConnectionMgrConnect()
        End If
        If Not connectionMgrSuccess Then
            MsgDisplayer.Show("Could not connect to the network. Check your network connection settings.")
            Cursor.Current = Cursors.Default
            Return False
        End If

        Dim portNum As New IntPtr(CType(port, Integer))
        LoginTransaction(server, portNum, userid, password)

        Do While isTransactionDone() = False
            Thread.Sleep(200)
        Loop

        Cursor.Current = Cursors.Default
        errorMessage = Runtime.InteropServices.Marshal.PtrToStringUni(getErrorMessage())

        If errorMessage = "" Then
            'Now get the system settings
            GetSystemSettingsTransaction(server, portNum, userid, password, aTapeFormInterface.getAppPath)
            Do While isTransactionDone() = False
                Thread.Sleep(200)
            Loop
            If File.Exists(aTapeFormInterface.getAppPath + "\worktype.ini") Then
                aTapeFormInterface.getIniFile.getWorktypesFromIniFile()
            End If
            If File.Exists(aTapeFormInterface.getAppPath + "\priority.ini") Then
                aTapeFormInterface.getIniFile.getPrioritiesFromIniFile()
            End If
        End If

        ' The connection is released before any message box is shown.
        If Me.useConnectionManager Then
            ConnectionMgrDisconnect()
        End If

        If (errorMessage <> "") Then
            MsgDisplayer.Show("Cannot Login. " + errorMessage)
        Else
            ' The success message is skipped for one fixed server name.
            If (server <> "sonnet.vendor.example") Then
                MsgDisplayer.ShowInformation("Success!")
            End If
        End If

        Return (errorMessage = "")
    End Function

    ''' <summary>
    ''' Same blocking pattern as isLoginSuccessful, sending the configured default author as the
    ''' user's name; returns True when the native error message is empty.
    ''' </summary>
    Public Function isCreatePortnexusUserSuccessful(ByVal server As String, ByVal port As String, ByVal userid As String) As Boolean
        Dim errorMessage As String
        Cursor.Current = Cursors.WaitCursor
        Dim connectionMgrSuccess As Boolean = True
        If Me.useConnectionManager Then
            connectionMgrSuccess = ConnectionMgrConnect
        End If
        If Not connectionMgrSuccess Then
            MsgDisplayer.Show("Could not connect to the network. Check your network connection settings.")
            Cursor.Current = Cursors.Default
            Return False
        End If

        Dim portNum As New IntPtr(CType(port, Integer))
        CreatePortnexusUserTransaction(server, portNum, userid, aTapeFormInterface.getIniFile.defaultAuthor)
        Do While isTransactionDone() = False
            Thread.Sleep(200)
        Loop

        Cursor.Current = Cursors.Default
        errorMessage = Runtime.InteropServices.Marshal.PtrToStringUni(getErrorMessage())

        If Me.useConnectionManager Then
            ConnectionMgrDisconnect()
        End If

        If (errorMessage <> "") Then
            MsgDisplayer.Show("Cannot create a Sonnet user. " + errorMessage)
            Return False
        Else
            Return True
        End If
    End Function


    Public Function hasTape() As Boolean
        Return (Not currentTape Is Nothing)
    End Function

    ''' <summary>
    ''' Compares full paths exactly; False whenever the recorder is empty.
    ''' </summary>
    Public Function isCurrentTape(ByVal aTape As Tape)
        If (Not hasTape()) Then
            Return False
        End If
        Return aTape.filename.Equals(currentTape.filename)
    End Function

    Public Function getSonnetServer() As String
        Return aTapeFormInterface.getIniFile().sonnetServer
    End Function

    Public Function getSonnetUserid() As String
        Return aTapeFormInterface.getIniFile().sonnetUserid
    End Function

    Public Function getSonnetPassword() As String
        Return aTapeFormInterface.getIniFile().sonnetPassword
    End Function

    Public Function getSonnetPort() As Integer
        Return aTapeFormInterface.getIniFile().sonnetPort
    End Function

    ''' <summary>
    ''' Needs a configured server. Fetches the job status page synchronously into the viewer.
    ''' Protocol errors report the HTTP status code, connect failures and other web errors show a
    ''' message, and exceptions of any other type propagate to the caller.
    ''' </summary>
    Public Sub DisplayJobStatusHTML(ByVal aViewer As OpenNETCF.Windows.Forms.HTMLViewer)
        Dim aIniFile As IniFile = aTapeFormInterface.getIniFile()

        If (aIniFile.sonnetServer = "") Then
            Me.displayMessage("A server is required to display job status." + vbCrLf + "See the settings screen.")
            Return
        End If

        Dim aURL As String = Me.createURL()

        Cursor.Current = Cursors.WaitCursor
        If Me.useConnectionManager Then
            ConnectionMgrConnect()
        End If
        Try
            aViewer.Clear()
            aViewer.Source = Me.GetHTMLFromURL(aURL)
        Catch e As System.Net.WebException
            If e.Status = System.Net.WebExceptionStatus.ProtocolError Then
                Dim response As System.Net.HttpWebResponse = CType(e.Response, System.Net.HttpWebResponse)
                Me.displayMessage("Server returned protocol error '" + response.StatusCode.ToString + "'.")
                response.Close()
            ElseIf e.Status = System.Net.WebExceptionStatus.ConnectFailure Then
                Me.displayMessage("Could not connect to the server.")
            Else
                Me.displayMessage("Exception attempting to connect to server.")
            End If
        End Try

        If Me.useConnectionManager Then
            ConnectionMgrDisconnect()
        End If
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes the value through a Dumper rooted at the application path.
    ''' </summary>
    Public Sub dump(ByVal aString)
        Dim aDumper As Dumper = New Dumper(Me.aTapeFormInterface.getAppPath)
        aDumper.dump(aString)
    End Sub

    Private Function createURL() As String
        Dim aIniFile As IniFile = aTapeFormInterface.getIniFile()

        Dim url As String

        ' url starts as Nothing, which string concatenation with + treats as empty.
        If (aIniFile.sonnetPort = 443) Then
            url = url + "https://"
        Else
            url = url + "http://"
        End If

        url = url + aIniFile.sonnetServer
        If (aIniFile.sonnetPort <> 443) And (aIniFile.sonnetPort <> 80) Then
            url = url + ":" + CStr(aIniFile.sonnetPort)
        End If

        url = url + "/spsedictation/FindDictationsHTMLServlet?"
        url = url + "userid=" + SonnetURLEncrypter.encrypt(aIniFile.sonnetUserid)
        url = url + "&pwd=" + SonnetURLEncrypter.encrypt(aIniFile.sonnetPassword)
        url = url + "&numStatus=" + SonnetURLEncrypter.encrypt("12")
        url = url + "&status1=" + SonnetURLEncrypter.encrypt("1") + "&status2=" + SonnetURLEncrypter.encrypt("2") + "&status3=" + SonnetURLEncrypter.encrypt("4") + "&status4=" + SonnetURLEncrypter.encrypt("10") + "&status5=" + SonnetURLEncrypter.encrypt("11") + "&status6=" + SonnetURLEncrypter.encrypt("13")
        url = url + "&status7=" + SonnetURLEncrypter.encrypt("14") + "&status8=" + SonnetURLEncrypter.encrypt("17") + "&status9=" + SonnetURLEncrypter.encrypt("12") + "&status10=" + SonnetURLEncrypter.encrypt("18") + "&status11=" + SonnetURLEncrypter.encrypt("19") + "&status12=" + SonnetURLEncrypter.encrypt("3")
        Return url
    End Function

    Public Sub addPatientID(ByVal aPatientID As String)
        Me.aTapeFormInterface.getIniFile().addPatientID(aPatientID)
    End Sub

    ''' <summary>
    ''' Synchronous GET returning the whole response body as one string; the response is closed
    ''' after reading, and request errors propagate to DisplayJobStatusHTML.
    ''' </summary>
    Private Function GetHTMLFromURL(ByVal URL As String) As String
        Dim result As String

        'Send the HTTP Request.
        Dim requestObject As System.Net.WebRequest

        requestObject = System.Net.HttpWebRequest.Create(URL)
        Dim responseObject As System.Net.HttpWebResponse = requestObject.GetResponse()
        Dim aStreamReader As New System.IO.StreamReader(responseObject.GetResponseStream)
        result = aStreamReader.ReadToEnd()
        responseObject.Close()

        Return result
    End Function

    ''' <summary>
    ''' Stops the send queue only when it has been created.
    ''' </summary>
    Public Sub shutdown()
        If Not Me.aSendQueue Is Nothing Then
            Me.aSendQueue.stopQueue()
        End If
    End Sub

    ''' <summary>
    ''' Returns the same word that popupAllButtons and emptyRecorder put at the start of the label.
    ''' </summary>
    Public Function getStopText() As String
        If (Me.isFrench()) Then
            Return "Arrêt"
        Else
            Return "Stopped"
        End If
    End Function

    Public Function getAppPath()
        Return aTapeFormInterface.getAppPath
    End Function

#End Region

#Region "private methods"

    ''' <summary>
    ''' Skips the image change when the level is unchanged. Levels past the last image are clamped:
    ''' level 12 with 11 images shows index 10. Negative levels do not reach here because
    ''' displayRecordingLevel filters them.
    ''' </summary>
    Private Sub displayRecordingLevelImage(ByVal level As Long)
        If (level <> previousVolumeLevel) Then
            Dim imageIndex As Integer = CType(level, Integer)
            If (level >= numVolumeImages) Then
                imageIndex = numVolumeImages - 1
            End If
            ImageRecLevel.Image = volumeImages(imageIndex)
        End If
        previousVolumeLevel = CType(level, Integer)
    End Sub

    ''' <summary>
    ''' Formats seconds as mm:ss with Fix truncating the minutes: 125 gives 02:05, 600 gives 10:00,
    ''' and 6000 seconds gives 100:00 because minutes are not limited to two digits.
    ''' </summary>
    Private Function FormatTimeFromSeconds(ByVal seconds As Long) As String
        Dim minutes As Long
        Dim remainder As Long
        Dim minuteString As String
        Dim secondString As String

        minutes = Fix(seconds / 60)
        remainder = seconds Mod 60

        If (minutes < 10) Then
            minuteString = "0" + FormatNumber(minutes, 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Else
            minuteString = FormatNumber(minutes, 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End If

        If (remainder < 10) Then
            secondString = "0" + FormatNumber(remainder, 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Else
            secondString = FormatNumber(remainder, 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End If

        Return minuteString + ":" + secondString
    End Function

    ''' <summary>
    ''' Updates the slider while recording and returns its value as mm:ss. For normal recording, a
    ''' growing tape or a set lockToMax pins the slider to the end and keeps it there. For insert
    ''' recording the slider advances by the new session seconds and is clamped: at 10 with 2 new
    ''' seconds on an 11-second tape it ends at 11.
    ''' </summary>
    Private Function overdubTapeLength(ByVal aTape As Tape, ByVal isInsertAudio As Boolean) As String
        Dim overDubLengthInSeconds As Long
        Dim previousMax As Long = Me.aSlider.max
        aSlider.setSliderMax(aTape.getSeconds)
        overDubLengthInSeconds = Me.IncrementalChangeOnRecordingSessionLength(aTape)
        'If slider is in the Following mode, always show the maximum value.
        If Not isInsertAudio And (Me.aSlider.max > previousMax Or Me.aSlider.lockToMax) Then
            Me.aSlider.lockToMax = True
            Me.aSlider.setValue(Me.aSlider.max)
        Else
            Me.aSlider.setValue(Me.aSlider.value + overDubLengthInSeconds)
        End If
        If aSlider.value > aSlider.max Then
            aSlider.setValue(aSlider.max)
        End If
        Return FormatTimeFromSeconds(aSlider.value)
    End Function

    ''' <summary>
    ''' Returns the seconds recorded since the last call: a session at 7 with 4 stored returns 3 and
    ''' stores 7. Zero or negative differences are returned but leave the stored value unchanged.
    ''' </summary>
    Private Function IncrementalChangeOnRecordingSessionLength(ByVal aTape As Tape) As Long
        Dim sessionLengthInSeconds As Long = aTape.GetRecordingSessionSeconds()
        Dim incrementalLength As Long = sessionLengthInSeconds - previousSessionLength
        If (incrementalLength > 0) Then
            previousSessionLength = CType(sessionLengthInSeconds, Integer)
        End If
        Return incrementalLength
    End Function

    ''' <summary>
    ''' Priority is the selected index plus one, so item 0 gives 1; no selection gives 0, which is
    ''' outside 1 to 3 and leaves the tape's priority as it was. A form without the list sets 3.
    ''' </summary>
    Private Sub setPriorityFromSelectedPriority()
        Dim numberOfPriorities As Long = 3
        Dim selectedPriority As Long
        If Not getComboPriority() Is Nothing Then
            selectedPriority = getComboPriority().SelectedIndex + 1
        Else
            selectedPriority = 3 'Set the priority to 3 if there are no priorities to select.
        End If
        If (Me.currentTape IsNot Nothing And (selectedPriority >= 1 And selectedPriority <= numberOfPriorities)) Then
            Me.currentTape.setPriority(selectedPriority)
        End If
    End Sub

    ''' <summary>
    ''' The language choice comes from the settings and decides every bilingual label in this class.
    ''' </summary>
    Private Function isFrench() As Boolean
        Return Me.aTapeFormInterface.getIniFile().isFrench()
    End Function

#End Region

End Class
