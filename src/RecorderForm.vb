''' <summary>
''' The recorder window. It reads the settings and the skin, places its controls at the skin's
''' coordinates, creates TapeGUI (or TapeGUISmartphone) with itself, and starts the jobs from
''' clicks, keys, a timer and the menu.
''' </summary>
Public Class RecorderForm
    Inherits Forms.Form
    Implements TapeInterface.TapeFormInterface

    ''' <summary>
    ''' Main looks for this exact, case-sensitive argument anywhere on the command line; when it is
    ''' present the Smartphone skin and TapeGUISmartphone are used, otherwise the PocketPC skin and
    ''' TapeGUI.
    ''' </summary>
    Private Const SMARTPHONE_SWITCH As String = "-smartphone"

    Private appPath As String
    ''' <summary>
    ''' Loaded once in the constructor and written back after a successful settings login and again
    ''' when the form closes; TapeGUI reaches the same object through getIniFile.
    ''' </summary>
    Private aIniFile As IniFile
    Private aSkin As Skin
    ''' <summary>
    ''' Always set by the constructor; on the Smartphone it is the same object as aSmartphoneGUI, so
    ''' all shared calls go through this field and only the keypad handling needs the Smartphone
    ''' type.
    ''' </summary>
    Private aTapeGUI As TapeGUI
    ''' <summary>
    ''' Stays Nothing on the Pocket PC, which is how ProcessCmdKey tells the two modes apart.
    ''' </summary>
    Private aSmartphoneGUI As TapeGUISmartphone
    ''' <summary>
    ''' Set only by isLicensed, so it reads False until openRecorder has called that.
    ''' </summary>
    Private inDemo As Boolean

    Private pbRecord As New Forms.PictureBox
    Private pbPlay As New Forms.PictureBox
    Private pbStop As New Forms.PictureBox
    Private pbRewind As New Forms.PictureBox
    Private pbFF As New Forms.PictureBox
    Private pbTape As New Forms.PictureBox
    Private pbLevel As New Forms.PictureBox
    Private pbThumb As New Forms.PictureBox
    Private lblSlider As New Label
    Private lblStatus As New Label
    Private lblFilename As New Label
    Private comboWorkType As New ComboBox
    Private comboPriority As New ComboBox
    Private comboPatientID As New ComboBox
    Private comboPatientName As New ComboBox
    Private textDescription As New TextBox
    Private textFilename As New TextBox
    ''' <summary>
    ''' Started at the end of the constructor and stopped first in OnFormClosed, so ticks reach
    ''' TapeGUI only while it is running.
    ''' </summary>
    Private WithEvents timer As New Forms.Timer

    Public Shared Sub Main(ByVal args As String())
        ' Application.StartupPath is the folder the ini file and skin are read from; Array.IndexOf
        ' compares whole arguments, so "-smartphone" matches but "-Smartphone" or "--smartphone"
        ' do not.
        Dim aForm As RecorderForm = openRecorder(Application.StartupPath, Array.IndexOf(args, SMARTPHONE_SWITCH) >= 0)
        ' Nothing means the licence check failed and the form has already been disposed, so Main
        ' ends without showing a window.
        If aForm IsNot Nothing Then
            Application.Run(aForm)
        End If
    End Sub

    ''' <summary>
    ''' Creates the recorder and checks the licence before it can record. An unlicensed device sees
    ''' the registration dialog, and Nothing is returned unless it is registered then. A licensed
    ''' recorder starts recording at once when recordOnStartup is Y.
    ''' </summary>
    Public Shared Function openRecorder(ByVal anAppPath As String, ByVal isSmartphone As Boolean) As RecorderForm
        Dim aForm As New RecorderForm(anAppPath, isSmartphone)
        ' isLicensed also sets inDemo, so it has to run before the demo caption is added.
        If Not aForm.isLicensed() Then
            aForm.register()
            ' The device is asked again rather than relying on register, which only shows a
            ' message; cancelling the dialog or a refused request leaves it unregistered here.
            If Not New OpusRegister().isDeviceRegistered() Then
                aForm.Dispose()
                Return Nothing
            End If
        End If
        If aForm.inDemo Then
            aForm.Text = aForm.Text + " (demo)"
        End If
        ' Only the exact text "Y" starts recording, and only after the licence check, so a device
        ' that is unlicensed and did not register never records on startup.
        If aForm.aIniFile.recordOnStartup = "Y" Then
            aForm.aTapeGUI.pressRecordButton()
        End If
        Return aForm
    End Function

    ''' <summary>
    ''' The order matters: the ini file and skin are loaded before layoutControls reads the skin's
    ''' coordinates, and TapeGUI is created only once the controls and menu exist, since it gets the
    ''' form itself and reads its controls through the TapeFormInterface getters.
    ''' </summary>
    Public Sub New(ByVal anAppPath As String, ByVal isSmartphone As Boolean)
        appPath = anAppPath
        ' The ini path is appPath, a backslash and VoiceWave.ini, e.g. a startup folder \Program
        ' Files\Dictation gives \Program Files\Dictation\VoiceWave.ini.
        aIniFile = New IniFile(appPath & "\VoiceWave.ini", appPath)
        aIniFile.setAllIniValues()
        If isSmartphone Then
            aSkin = New SmartphoneSkin
            aSkin.loadSkinConfiguration(appPath, "Smartphone")
        Else
            aSkin = New Skin
            aSkin.loadSkinConfiguration(appPath, "PocketPC")
        End If
        Text = "Dictation"
        ' Color.FromArgb with one Integer reads the top byte as alpha, so a skin colour written as
        ' &HFF0000 with no alpha byte comes out fully transparent.
        BackColor = Color.FromArgb(aSkin.backgroundColor)
        ForeColor = Color.FromArgb(CInt(aSkin.textColor))
        layoutControls()
        Me.Menu = createMenu()
        If isSmartphone Then
            ' The Smartphone GUI is kept in both fields; highlightRecordButton starts the keypad
            ' highlight on the record button before the shared field is set.
            aSmartphoneGUI = New TapeGUISmartphone(Me)
            aSmartphoneGUI.highlightRecordButton()
            aTapeGUI = aSmartphoneGUI
        Else
            aTapeGUI = New TapeGUI(Me)
        End If
        fillLists()
        aTapeGUI.populatePatientList()
        ' Four ticks a second drive the tape animation, the level meter and the playback or
        ' winding steps in timer_Tick.
        timer.Interval = 250
        timer.Enabled = True
    End Sub

    ''' <summary>
    ''' Needs aTapeGUI, so it can only run after the constructor. TapeGUI registered, device
    ''' unregistered, TapeGUI in demo: inDemo True and the result True. TapeGUI registered, device
    ''' unregistered, no demo, not a DMS version: False. TapeGUI not registered: False whatever the
    ''' rest.
    ''' </summary>
    Private Function isLicensed() As Boolean
        Dim registered As Boolean = New OpusRegister().isDeviceRegistered()
        ' A device that is registered is never in demo, whatever TapeGUI reports.
        inDemo = Not registered AndAlso aTapeGUI.isDemo()
        Return aTapeGUI.isRegistered() AndAlso (aIniFile.isDMSVersion() Or registered Or inDemo)
    End Function

#Region "layout"

    ''' <summary>
    ''' Sets the bounds and adds the control straight to the form; the entry fields do not go
    ''' through here but are added to fieldPanel instead.
    ''' </summary>
    Private Sub place(ByVal aControl As Forms.Control, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        aControl.SetBounds(x, y, width, height)
        Controls.Add(aControl)
    End Sub

    Private Sub placeButton(ByVal aPictureBox As Forms.PictureBox, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        ' StretchImage scales each skin image to the box the skin gives, so the image files need
        ' not have that exact size.
        aPictureBox.SizeMode = Forms.PictureBoxSizeMode.StretchImage
        place(aPictureBox, x, y, width, height)
    End Sub

    ''' <summary>
    ''' Only the position comes from the skin, and every command button is 60 by 24; the button is
    ''' returned so the caller can attach its Click handler, and no field keeps it.
    ''' </summary>
    Private Function placeCommand(ByVal caption As String, ByVal x As Integer, ByVal y As Integer) As Forms.Button
        Dim aButton As New Forms.Button
        aButton.Text = caption
        place(aButton, x, y, 60, 24)
        Return aButton
    End Function

    Private Sub layoutControls()
        With aSkin
            placeButton(pbTape, .tapeX, .tapeY, .tapeWidth, .tapeHeight)
            pbTape.Image = .noTapeImage
            placeButton(pbLevel, .volumeImageX, .volumeImageY, .volumeImageWidth, .volumeImageHeight)
            pbLevel.Image = .volumeImages(0)
            placeButton(pbRewind, .rewindButtonX, .rewindButtonY, .rewindButtonWidth, .rewindButtonHeight)
            placeButton(pbPlay, .playButtonX, .playButtonY, .playButtonWidth, .playButtonHeight)
            placeButton(pbFF, .ffButtonX, .ffButtonY, .ffButtonWidth, .ffButtonHeight)
            ' pbStop sits at the skin's record-insert position and its click calls
            ' pressRecordInsertButton; getStopPictureBox hands this box to TapeGUI.
            placeButton(pbStop, .recordInsertButtonX, .recordInsertButtonY, .recordInsertButtonWidth, .recordInsertButtonHeight)
            placeButton(pbRecord, .recordButtonX, .recordButtonY, .recordButtonWidth, .recordButtonHeight)

            ' The thumb is centred on lblSliderX by integer division, e.g. lblSliderX 20 and a
            ' thumb 16 wide put its left edge at 12.
            placeButton(pbThumb, .lblSliderX - .sliderButtonWidth \ 2, .lblSliderY, .sliderButtonWidth, .sliderButtonHeight)
            pbThumb.Image = .sliderButtonImage
            ' The slider bar runs from lblSliderX to the tape's right edge, half as tall as the
            ' thumb and a quarter of the way down, so it is centred on it: a 16-high thumb gives a
            ' bar 8 high starting 4 down.
            place(lblSlider, .lblSliderX, .lblSliderY + .sliderButtonHeight \ 4, .tapeX + .tapeWidth - .lblSliderX, .sliderButtonHeight \ 2)
            lblSlider.BackColor = Color.FromArgb(.sliderBackgroundColor)

            ' The lambdas read aTapeGUI only when clicked, so they work even though the field is
            ' set after layoutControls returns.
            AddHandler placeCommand("New", .pbNewX, .pbNewY).Click, Sub() aTapeGUI.insertFile("")
            AddHandler placeCommand("Close", .pbCloseX, .pbCloseY).Click, Sub() aTapeGUI.close()
            AddHandler placeCommand("Email", .pbEmailX, .pbEmailY).Click, Sub() aTapeGUI.emailIt()
            place(lblStatus, .labelStatusX, .labelStatusY, .tapeX + .tapeWidth - .labelStatusX, 16)

            ' The six entry fields stack in 24-pixel rows inside one panel, captions in a 70-pixel
            ' column and fields from x 72, each caption 3 pixels lower than its field so the texts
            ' line up.
            Dim fieldPanel As New Forms.Panel
            Dim fields As Forms.Control() = {comboWorkType, comboPriority, comboPatientID, comboPatientName, textDescription, textFilename}
            Dim captions As String() = {"Work type", "Priority", "Patient ID", "Name", "Description", "File"}
            Dim i As Integer
            For i = 0 To fields.Length - 1
                ' The last row reuses lblFilename instead of a new label, so getLabelFilename
                ' returns the "File" caption.
                Dim aLabel As Label = lblFilename
                If i < fields.Length - 1 Then
                    aLabel = New Label
                End If
                aLabel.Text = captions(i)
                aLabel.SetBounds(0, i * 24 + 3, 70, 18)
                ' Fields end at the tape's right edge: tapeX 10, tapeWidth 200 and
                ' FrameFileInfoLeft 10 give a panel 200 wide and fields 128 wide.
                fields(i).SetBounds(72, i * 24, .tapeX + .tapeWidth - .FrameFileInfoLeft - 72, 20)
                fieldPanel.Controls.Add(aLabel)
                fieldPanel.Controls.Add(fields(i))
            Next
            ' One 24-pixel row per field, 144 high for the six.
            place(fieldPanel, .FrameFileInfoLeft, .FrameFileInfoTop, .tapeX + .tapeWidth - .FrameFileInfoLeft, fields.Length * 24)
            ' The width leaves tapeX as a margin on both sides of the tape, 220 for the numbers
            ' above; the height ends 4 pixels below the field panel.
            ClientSize = New Size(.tapeX * 2 + .tapeWidth, .FrameFileInfoTop + fields.Length * 24 + 4)
        End With
        ' The thumb overlaps the slider bar, so it is raised above every other control to stay
        ' visible and clickable.
        pbThumb.BringToFront()

        AddHandler pbRecord.Click, Sub() aTapeGUI.pressRecordButton()
        AddHandler pbStop.Click, Sub() aTapeGUI.pressRecordInsertButton()
        AddHandler pbPlay.Click, Sub() aTapeGUI.pressPlayButton()
        AddHandler pbRewind.Click, Sub() aTapeGUI.pressRewindButton()
        AddHandler pbFF.Click, Sub() aTapeGUI.pressFFButton()
        ' Dragging: MouseDown arms TapeGUI, thumbMove passes positions on only while TapeGUI
        ' reports the thumb as held, and MouseUp ends the drag.
        AddHandler pbThumb.MouseDown, Sub() aTapeGUI.thumbMouseDown()
        AddHandler pbThumb.MouseMove, AddressOf thumbMove
        AddHandler pbThumb.MouseUp, Sub() aTapeGUI.thumbMouseUp()
        ' A patient ID typed into the combo box is offered to TapeGUI when the box loses focus.
        AddHandler comboPatientID.Leave, AddressOf patientIDLeave
    End Sub

    ''' <summary>
    ''' Work types are the settings' entries that are not empty. Priorities fall back to the three
    ''' names that sendToSonnet maps to numbers.
    ''' </summary>
    Private Sub fillLists()
        ' Called from the constructor and again after a successful settings login, so both lists
        ' are cleared first to avoid duplicates.
        comboWorkType.Items.Clear()
        For Each aWorkType As String In aIniFile.workType
            If aWorkType <> "" Then
                comboWorkType.Items.Add(aWorkType)
            End If
        Next
        comboPriority.Items.Clear()
        For Each aPriority As String In aIniFile.priorities
            If aPriority <> "" Then
                comboPriority.Items.Add(aPriority)
            End If
        Next
        ' The fallback applies only when the settings hold no non-empty priority at all.
        If comboPriority.Items.Count = 0 Then
            comboPriority.Items.AddRange(New String() {"High", "Medium", "Low"})
        End If
    End Sub

    ''' <summary>
    ''' Built before aTapeGUI exists; like the button handlers, the lambdas read the field only when
    ''' an item is chosen.
    ''' </summary>
    Private Function createMenu() As Forms.MainMenu
        Dim fileMenu As New Forms.MenuItem("File")
        fileMenu.MenuItems.Add("New", Sub() aTapeGUI.insertFile(""))
        fileMenu.MenuItems.Add("Open...", AddressOf openClick)
        fileMenu.MenuItems.Add("Close", Sub() aTapeGUI.close())
        fileMenu.MenuItems.Add("Email", Sub() aTapeGUI.emailIt())
        fileMenu.MenuItems.Add("Send", Sub() aTapeGUI.sendToSonnet())
        ' Close raises OnFormClosed, which does the shutdown work.
        fileMenu.MenuItems.Add("Exit", Sub() Close())
        Dim toolsMenu As New Forms.MenuItem("Tools")
        ' Modal; the queue window refreshes itself on its own timer until it is closed.
        toolsMenu.MenuItems.Add("Send queue...", Sub() Call New SendQueueForm(aTapeGUI).ShowDialog())
        toolsMenu.MenuItems.Add("Job status...", AddressOf jobStatusClick)
        toolsMenu.MenuItems.Add("Settings...", AddressOf settingsClick)
        toolsMenu.MenuItems.Add("Microphone volume...", AddressOf volumeClick)
        ' Registering from the menu only reports the answer; the licence and demo state are not
        ' checked again.
        toolsMenu.MenuItems.Add("Register...", Sub() register())
        ' Read once when the menu is built, so changing the setting later neither adds nor removes
        ' the item.
        If aIniFile.isPortnexus() Then
            toolsMenu.MenuItems.Add("Create Portnexus user", AddressOf portnexusClick)
        End If
        Return New Forms.MainMenu(New Forms.MenuItem() {fileMenu, toolsMenu})
    End Function

    ''' <summary>
    ''' A small modal dialog with one text box per caption. Returns the texts, or Nothing when
    ''' cancelled.
    ''' </summary>
    Private Shared Function askFields(ByVal title As String, ByVal okText As String, ByVal captions As String(), ByVal values As String()) As String()
        Dim dialog As New Forms.Form
        ' One box per caption; values must hold at least as many entries as captions, or values(i)
        ' throws.
        Dim boxes(captions.Length - 1) As TextBox
        Dim i As Integer
        dialog.Text = title
        For i = 0 To captions.Length - 1
            Dim aLabel As New Label
            aLabel.Text = captions(i)
            aLabel.SetBounds(4, i * 24 + 7, 80, 18)
            boxes(i) = New TextBox
            boxes(i).Text = values(i)
            boxes(i).SetBounds(86, i * 24 + 4, 140, 20)
            ' Masking depends on the exact caption "Password".
            If captions(i) = "Password" Then
                boxes(i).PasswordChar = "*"c
            End If
            dialog.Controls.Add(aLabel)
            dialog.Controls.Add(boxes(i))
        Next
        Dim okButton As New Forms.Button
        okButton.Text = okText
        okButton.DialogResult = Forms.DialogResult.OK
        okButton.SetBounds(86, captions.Length * 24 + 8, 68, 22)
        Dim cancelButton As New Forms.Button
        cancelButton.Text = "Cancel"
        cancelButton.DialogResult = Forms.DialogResult.Cancel
        cancelButton.SetBounds(158, captions.Length * 24 + 8, 68, 22)
        dialog.Controls.Add(okButton)
        dialog.Controls.Add(cancelButton)
        ' Enter presses OK and Escape presses Cancel.
        dialog.AcceptButton = okButton
        dialog.CancelButton = cancelButton
        ' The rows plus room for the buttons: four captions give a height of 132, with the buttons
        ' from 104 to 126.
        dialog.ClientSize = New Size(232, captions.Length * 24 + 36)
        ' Closing the dialog any way but OK, its close box included, returns Nothing.
        If dialog.ShowDialog() <> Forms.DialogResult.OK Then
            Return Nothing
        End If
        Dim texts(captions.Length - 1) As String
        For i = 0 To captions.Length - 1
            texts(i) = boxes(i).Text
        Next
        Return texts
    End Function

#End Region

#Region "events"

    ''' <summary>
    ''' Only one state is served per tick, in the order recording, playing, rewinding, forwarding;
    ''' play, rewind and forward move one step per tick, so their pace follows the 250 ms interval.
    ''' </summary>
    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        If aTapeGUI.isRecording() Then
            aTapeGUI.displayTapeSpin()
            aTapeGUI.displayRecordingLevel()
            aTapeGUI.displayRecordingLabel()
        ElseIf aTapeGUI.isPlaying() Then
            aTapeGUI.play()
        ElseIf aTapeGUI.isRewinding() Then
            aTapeGUI.rewind()
        ElseIf aTapeGUI.isForwarding() Then
            aTapeGUI.forward()
        End If
    End Sub

    Private Sub thumbMove(ByVal sender As Object, ByVal e As Forms.MouseEventArgs)
        If aTapeGUI.isThumbMouseDown() Then
            ' e.X is measured from the thumb's left edge, so adding pbThumb.Left gives a form
            ' coordinate: Left 12 and e.X 5 report 17.
            aTapeGUI.thumbMouseMove(pbThumb.Left + e.X)
        End If
    End Sub

    ''' <summary>
    ''' On the Smartphone the keypad drives the recorder before any control sees the key.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Forms.Message, ByVal keyData As Forms.Keys) As Boolean
        ' Only plain Left, Right and Enter are taken, and returning True keeps them from the
        ' focused control; keys with modifiers do not match and fall through to the base class.
        If aSmartphoneGUI IsNot Nothing Then
            If keyData = Forms.Keys.Left Then
                aSmartphoneGUI.moveHighlightLeft()
                Return True
            ElseIf keyData = Forms.Keys.Right Then
                aSmartphoneGUI.moveHighlightRight()
                Return True
            ElseIf keyData = Forms.Keys.Enter Then
                aSmartphoneGUI.pressActionButton()
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub patientIDLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' The trimmed text is compared with the list items exactly, so "ab12" is added even when
        ' "AB12" is listed, and a blank entry adds nothing.
        Dim aPatientID As String = Trim(comboPatientID.Text)
        If aPatientID <> "" And Not comboPatientID.Items.Contains(aPatientID) Then
            aTapeGUI.addPatientID(aPatientID)
        End If
    End Sub

    Private Sub openClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As New Forms.OpenFileDialog
        dialog.InitialDirectory = aIniFile.audioPath
        dialog.Filter = "Dictations (*.wav)|*.wav"
        If dialog.ShowDialog() = Forms.DialogResult.OK Then
            aTapeGUI.insertFile(dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' The timer stops first so no tick calls into TapeGUI during or after close and shutdown; the
    ''' ini file is written last so settings changed during the session are kept.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As Forms.FormClosedEventArgs)
        timer.Enabled = False
        aTapeGUI.close()
        aTapeGUI.shutdown()
        aIniFile.writeIniFile()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub settingsClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog opens with the current ini values, the port turned into text for its box.
        Dim values As String() = askFields("Settings", "Login", New String() {"Server", "Port", "User ID", "Password"}, _
            New String() {aIniFile.sonnetServer, CStr(aIniFile.sonnetPort), aIniFile.sonnetUserid, aIniFile.sonnetPassword})
        ' Nothing is saved unless the dialog was confirmed, the port is numeric and TapeGUI's
        ' login with the new values succeeds; "80a" is rejected before any login is tried, and a
        ' failed login leaves the old settings as they were.
        If values IsNot Nothing AndAlso IsNumeric(values(1)) AndAlso aTapeGUI.isLoginSuccessful(values(0), values(1), values(2), values(3)) Then
            aIniFile.sonnetServer = values(0)
            aIniFile.sonnetPort = values(1)
            aIniFile.sonnetUserid = values(2)
            aIniFile.sonnetPassword = values(3)
            aIniFile.writeIniFile()
            ' Refills the work type and priority lists from the ini values.
            fillLists()
        End If
    End Sub

    Private Sub volumeClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim aVolumeAdjuster As New VolumeAdjuster
        If Not aVolumeAdjuster.canAdjustVolume() Then
            MsgDisplayer.Show("This device does not support volume adjustments.")
            Return
        End If
        ' The box always starts at 50, not at the current volume.
        Dim values As String() = askFields("Microphone volume", "OK", New String() {"Percent"}, New String() {"50"})
        If values IsNot Nothing AndAlso IsNumeric(values(0)) Then
            ' CLng rounds a decimal entry to a whole number, e.g. "12.6" becomes 13.
            aVolumeAdjuster.setMicrophoneVolume(CLng(values(0)), False)
        End If
    End Sub

    Private Sub register()
        ' All eight fields start empty, in the order OpusRegister's constructor takes them.
        Dim values As String() = askFields("Register", "Send", New String() {"Serial number", "Email", "First name", "Last name", "City", "Country", "Street", "Postal code"}, _
            New String() {"", "", "", "", "", "", "", ""})
        If values Is Nothing Then
            Return
        End If
        Dim aRegister As New OpusRegister(values(0), values(1), values(2), values(3), values(4), values(5), values(6), values(7))
        Dim answer As String = aRegister.sendRegistrationRequest()
        ' An empty answer means success; any other text is shown as the error.
        If answer = "" Then
            MsgDisplayer.ShowInformation("This device is registered.")
        Else
            MsgDisplayer.Show(answer)
        End If
    End Sub

    Private Sub portnexusClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The new user is the device's phone number, created on the server and port from the ini
        ' file.
        Dim aPhoneNumber As String = New PhoneNumber().getPhoneNumber()
        If aTapeGUI.isCreatePortnexusUserSuccessful(aIniFile.sonnetServer, CStr(aIniFile.sonnetPort), aPhoneNumber) Then
            MsgDisplayer.ShowInformation("Sonnet user " + aPhoneNumber + " created.")
        End If
    End Sub

    Private Sub jobStatusClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As New Forms.Form
        ' The viewer fills the dialog, which takes the recorder's own client size; TapeGUI puts
        ' the job status page into it before it is shown.
        Dim viewer As New OpenNETCF.Windows.Forms.HTMLViewer
        viewer.Dock = Forms.DockStyle.Fill
        dialog.Text = "Job status"
        dialog.Controls.Add(viewer)
        dialog.ClientSize = ClientSize
        aTapeGUI.DisplayJobStatusHTML(viewer)
        dialog.ShowDialog()
    End Sub

#End Region

#Region "TapeFormInterface"

    ''' <summary>
    ''' These getters are how TapeGUI reaches the form's controls and settings; it drives the screen
    ''' through them.
    ''' </summary>
    Public Function getImageRecLevel() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getImageRecLevel
        Return pbLevel
    End Function

    Public Function getStatusLabel() As Label Implements TapeInterface.TapeFormInterface.getStatusLabel
        Return lblStatus
    End Function

    Public Function getImageTape() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getImageTape
        Return pbTape
    End Function

    Public Function getHwnd() As IntPtr Implements TapeInterface.TapeFormInterface.getHwnd
        Return Handle
    End Function

    Public Function getRecordPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getRecordPictureBox
        Return pbRecord
    End Function

    Public Function getPlayPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getPlayPictureBox
        Return pbPlay
    End Function

    Public Function getStopPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getStopPictureBox
        Return pbStop
    End Function

    Public Function getRewindPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getRewindPictureBox
        Return pbRewind
    End Function

    Public Function getFFPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getFFPictureBox
        Return pbFF
    End Function

    Public Function getSliderLabel() As Forms.Control Implements TapeInterface.TapeFormInterface.getSliderLabel
        Return lblSlider
    End Function

    Public Function getThumbPictureBox() As Forms.PictureBox Implements TapeInterface.TapeFormInterface.getThumbPictureBox
        Return pbThumb
    End Function

    ''' <summary>
    ''' This form has no charge code field, so Nothing is returned.
    ''' </summary>
    Public Function getComboChargeCode() As ComboBox Implements TapeInterface.TapeFormInterface.getComboChargeCode
        Return Nothing
    End Function

    Public Function getComboPriority() As ComboBox Implements TapeInterface.TapeFormInterface.getComboPriority
        Return comboPriority
    End Function

    Public Function getComboWorkType() As ComboBox Implements TapeInterface.TapeFormInterface.getComboWorkType
        Return comboWorkType
    End Function

    Public Function getComboPatientID() As ComboBox Implements TapeInterface.TapeFormInterface.getComboPatientID
        Return comboPatientID
    End Function

    Public Function getComboPatientName() As ComboBox Implements TapeInterface.TapeFormInterface.getComboPatientName
        Return comboPatientName
    End Function

    Public Function getTextDescription() As TextBox Implements TapeInterface.TapeFormInterface.getTextDescription
        Return textDescription
    End Function

    Public Function getTextFilename() As TextBox Implements TapeInterface.TapeFormInterface.getTextFilename
        Return textFilename
    End Function

    Public Function getLabelFilename() As Label Implements TapeInterface.TapeFormInterface.getLabelFilename
        Return lblFilename
    End Function

    Public Function getSkin() As Skin Implements TapeInterface.TapeFormInterface.getSkin
        Return aSkin
    End Function

    Public Function getAudioPath() As String Implements TapeInterface.TapeFormInterface.getAudioPath
        Return aIniFile.audioPath
    End Function

    Public Function getAppPath() As String Implements TapeInterface.TapeFormInterface.getAppPath
        Return appPath
    End Function

    Public Function getIniFile() As IniFile Implements TapeInterface.TapeFormInterface.getIniFile
        Return aIniFile
    End Function

    ''' <summary>
    ''' The same text box as getTextDescription.
    ''' </summary>
    Public Function getTextBoxDescription() As TextBox Implements TapeInterface.TapeFormInterface.getTextBoxDescription
        Return textDescription
    End Function

    Public Function getTextBoxPatientID() As TextBox Implements TapeInterface.TapeFormInterface.getTextBoxPatientID
        ' The patient ID is a combo box here, so there is no text box to return.
        Return Nothing
    End Function

#End Region

End Class
