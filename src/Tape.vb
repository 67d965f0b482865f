' Wraps a native audio library so that one object stands for one audio recording. It creates or
' opens a sound file through initSound, keeps the returned handle in userStf, and sends record,
' play, stop, seek and level queries through that handle. Work type, patient ID, description,
' priority and the creation stamp live in string fields; for an opened file they are read back
' from the native layer. The third constructor builds a Tape with no native handle, so methods
' that test userStf against IntPtr.Zero then do nothing or fall back to the stored fields, as they
' also do after Close.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices


Public Class Tape

    ''' <summary>
    ''' Full path of the sound file; with an audio folder it is that folder, a backslash and the
    ''' generated name.
    ''' </summary>
    Public filename As String
    Public backFile As String
    ''' <summary>
    ''' Bare file name without directory, kept in step with filename by the constructors and
    ''' setFilename.
    ''' </summary>
    Public filenameOnly As String
    ''' <summary>
    ''' Only the third constructor sets this; the other paths leave it at 0.
    ''' </summary>
    Public fileSize As Integer
    ''' <summary>
    ''' Length in seconds, filled by the second constructor from getSeconds and by the third from
    ''' its argument; tapelengthString formats it.
    ''' </summary>
    Public fileLength As Integer

    Private createDate, createTime As String
    Private workType, patientID, descr As String
    Private priority, context As String
    Private chargeCodeKey As String
    Private id1, id4, employeeName As String
    ''' <summary>
    ''' Native handle returned by initSound. IntPtr.Zero means there is no native session, either
    ''' because of the third constructor or because Close ran.
    ''' </summary>
    Private userStf As IntPtr
    Private action As IntPtr
    Private previousSessionLength As Long
    Private lockToMax As Boolean
    Private defaultAuthor As String


    ''' <summary>
    ''' Field widths used by SetTapeText to lay out the author, date and time header in front of the
    ''' caller's text.
    ''' </summary>
    Private Const authorLength = 40
    Private Const dateLength = 8
    Private Const timeLength = 5

    ''' <summary>
    ''' Action codes handed to SetupAction to choose what the native layer does next.
    ''' </summary>
    Dim ACTION_RECORD As IntPtr = New IntPtr(1)
    Dim ACTION_PLAY As IntPtr = New IntPtr(2)
    Dim ACTION_PAUSE As IntPtr = New IntPtr(3)
    Dim ACTION_REWIND As IntPtr = New IntPtr(4)
    Dim ACTION_FFWD As IntPtr = New IntPtr(5)
    Dim ACTION_STOP As IntPtr = New IntPtr(6)
    Dim ACTION_END As IntPtr = New IntPtr(7)
    Dim ACTION_START As IntPtr = New IntPtr(8)

    ''' <summary>
    ''' Native entry points. Most of them take the userStf handle as their first argument, so every
    ''' call on this object depends on the handle from initSound.
    ''' </summary>
    Private Declare Function initSound Lib "rcdrce.dll" Alias "INITSOUND" (ByVal soundFile As String, ByVal backFile As String, ByVal openOption As IntPtr) As IntPtr
    Private Declare Function SetText Lib "rcdrce.dll" Alias "SETTEXT" (ByVal userStf As IntPtr, ByVal storedText As String, ByVal textLength As IntPtr) As IntPtr
    Private Declare Function SetupAction Lib "rcdrce.dll" Alias "SETUPACTION" (ByVal userStf As IntPtr, ByVal action As IntPtr, ByVal handle As IntPtr) As IntPtr
    Private Declare Function StopTheBoard Lib "rcdrce.dll" Alias "STOPTHEBOARD" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setCompressionLevel Lib "rcdrce.dll" Alias "SETCOMPRESSIONLEVEL" (ByVal userStf As IntPtr, ByVal sampleRate As IntPtr, ByVal sampleSize As IntPtr, ByVal bitRate As IntPtr) As IntPtr
    Private Declare Function closeSound Lib "rcdrce.dll" Alias "CLOSESOUND" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function waveInProc Lib "rcdrce.dll" Alias "WAVEINPROC" (ByVal hwi As IntPtr, ByVal uMsg As IntPtr, ByVal dwInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr) As IntPtr
    Private Declare Function waveOutProc Lib "rcdrce.dll" Alias "WAVEOUTPROC" (ByVal hwi As IntPtr, ByVal uMsg As IntPtr, ByVal dwInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr) As IntPtr
    Private Declare Function hookWindowProc Lib "rcdrce.dll" Alias "hookWindowProc" (ByVal formHwnd As IntPtr, ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setPosition Lib "rcdrce.dll" Alias "SETPOSITION" (ByVal userStf As IntPtr, ByVal pos As IntPtr) As IntPtr
    Private Declare Function doAction Lib "rcdrce.dll" Alias "DOACTION" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setVolume Lib "rcdrce.dll" Alias "SETVOLUME" (ByVal userStf As IntPtr, ByVal Volume As IntPtr) As IntPtr
    Private Declare Function GetWaveInFormats Lib "rcdrce.dll" Alias "GetWaveInFormats" () As IntPtr
    Private Declare Function getTapeSeconds Lib "rcdrce.dll" Alias "GETTAPESECONDS" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getPosition Lib "rcdrce.dll" Alias "GETPOSITION" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function GetRecordingSessionSeconds Lib "rcdrce.dll" Alias "GETRECORDINGSESSIONSECONDS" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function flushRecordingBuffers Lib "rcdrce.dll" Alias "FLUSHRECORDINGBUFFERS" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getWorkType Lib "rcdrce.dll" Alias "GETWORKTYPE" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getPatientID Lib "rcdrce.dll" Alias "GETPATIENTID" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getDescription Lib "rcdrce.dll" Alias "GETDESCRIPTION" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getCreateDate Lib "rcdrce.dll" Alias "GETCREATEDATE" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function getCreateTime Lib "rcdrce.dll" Alias "GETCREATETIME" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setMovableDesktopWindow Lib "rcdrce.dll" Alias "setMovableDesktopWindow" (ByVal hwnd As IntPtr, ByVal height As IntPtr, ByVal top As IntPtr) As IntPtr
    Private Declare Function getOPUSDaysRemaining Lib "rcdrce.dll" Alias "getOPUSDaysRemaining" () As IntPtr
    Private Declare Function setPriority Lib "rcdrce.dll" Alias "SETPRIORITY" (ByVal userStf As IntPtr, ByVal PRIORITY As IntPtr) As IntPtr
    Private Declare Function getPriority Lib "rcdrce.dll" Alias "GETPRIORITY" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setInsertAudioOn Lib "rcdrce.dll" Alias "setInsertAudioOn" () As IntPtr
    Private Declare Function setInsertAudioOff Lib "rcdrce.dll" Alias "setInsertAudioOff" () As IntPtr
    Private Declare Function setRecognitionParameters Lib "rcdrce.dll" Alias "SETRECOGNITIONPARAMETERS" (ByVal userStf As IntPtr, ByVal viavoiceUser As String, ByVal enrollDesc As String, ByVal language As String, ByVal domain As String, ByVal dispatchTo As String) As IntPtr
    Private Declare Function isEncryptionOn Lib "rcdrce.dll" Alias "isEncryptionOn" () As IntPtr
    Private Declare Function isFileEncrypted Lib "rcdrce.dll" Alias "isFileEncrypted" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function isFileEncryptedWithIDOK Lib "rcdrce.dll" Alias "isFileEncryptedWithIDOK" (ByVal userStf As IntPtr) As IntPtr
    Private Declare Function setEncryptionOff Lib "rcdrce.dll" Alias "setEncryptionOff" () As IntPtr
    Private Declare Function setEncryptionOn Lib "rcdrce.dll" Alias "setEncryptionOn" (ByVal filename As String) As IntPtr
    Private Declare Function copyEncryptionKeyID Lib "rcdrce.dll" Alias "copyEncryptionKeyID" (ByVal buffer As String) As IntPtr
    Private Declare Function SendFileToWebServer Lib "rcdrce.dll" Alias "SendFileToWebServer" (ByVal server As String, ByVal url As String, ByVal portNumber As IntPtr, ByVal filename As String) As String

    Private Declare Function CreateDictationTransaction Lib "rcdrce.dll" Alias "CreateDictationTransaction" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String, ByVal filename As String, ByVal workType As String, ByVal Descr As String, ByVal PRIORITY As String, ByVal length As String, ByVal fileSize As String) As String
    Private Declare Function isTransactionDone Lib "rcdrce.dll" Alias "isTransactionDone" () As Boolean
    Private Declare Function getPercentDone Lib "rcdrce.dll" Alias "getPercentDone" () As IntPtr
    Private Declare Function getErrorMessage Lib "rcdrce.dll" Alias "getErrorMessage" () As String

    ''' <summary>
    ''' Starts a new recording named from the author and the current time, opens it natively and
    ''' stamps the creation date and time now.
    ''' </summary>
    Public Sub New(ByVal authorName As String, ByVal audioPath As String, ByVal useGSM As Boolean)
        filename = CreateFilename(authorName)
        filenameOnly = filename
        backFile = "backup_" & filename
        ' With an empty audioPath both names stay relative; otherwise the folder and a backslash
        ' are put before each.
        If audioPath <> "" Then
            filename = audioPath & "\" & filename
            backFile = audioPath & "\" & backFile
        End If

        createDate = ""
        createTime = ""
        priority = ""
        context = ""
        chargeCodeKey = ""
        id1 = ""
        id4 = ""
        employeeName = ""
        workType = ""
        patientID = ""
        descr = ""
        ' initSound must run before setCompressionLevel, which needs the handle it returns.
        userStf = initSound(filename, backFile, 1)

        ' Without GSM, bitRate is 0 and sampleRate and sampleSize keep the Integer default of 0,
        ' so all three zeros are passed.
        Dim bitRate As Integer = 0
        Dim sampleRate As Integer
        Dim sampleSize As Integer

        If useGSM Then
            bitRate = -1
            sampleRate = 8
            sampleSize = 16
        End If
        setCompressionLevel(userStf, sampleRate, sampleSize, bitRate)
        Dim rightNow As Date = Now
        ' Builds an eight-character yy/MM/dd date and a five-character HH:mm time, matching
        ' dateLength and timeLength. A year such as 2007 becomes "07", and month 3 becomes "03".
        createDate = TwoDigitYear(Year(rightNow)) & "/" & TwoDigits(Month(rightNow)) & "/" & TwoDigits(Day(rightNow))
        createTime = TwoDigits(Hour(rightNow)) & ":" & TwoDigits(Minute(rightNow))
        ' Kept only by this constructor; SetTapeText puts it at the front of the stored text.
        defaultAuthor = authorName
    End Sub

    ''' <summary>
    ''' Opens an existing sound file and reads its metadata back from the native layer.
    ''' </summary>
    Public Sub New(ByVal aFilename As String)
        Dim aFileInfo As New FileInfo(aFilename)

        filename = aFilename
        filenameOnly = aFileInfo.Name
        createDate = ""
        createTime = ""
        priority = ""
        context = ""
        chargeCodeKey = ""
        id1 = ""
        id4 = ""
        employeeName = ""
        workType = ""
        patientID = ""
        descr = ""
        ' The backup file sits in the same directory as the opened file, with "backup_" before its
        ' name.
        backFile = Path.Combine(Path.GetDirectoryName(filename), "backup_" & Path.GetFileName(filename))
        userStf = initSound(filename, backFile, 1)
        Dim hWorkType As IntPtr
        Dim hPatientID As IntPtr
        Dim hDesc As IntPtr
        Dim hDate As IntPtr
        Dim hTime As IntPtr
        ' Each getter returns a pointer to a UTF-16 string. A zero pointer leaves the field at the
        ' empty string set above.
        hWorkType = getWorkType(userStf)
        If Not hWorkType.Equals(IntPtr.Zero) Then
            workType = Marshal.PtrToStringUni(hWorkType)
        End If
        hPatientID = getPatientID(userStf)
        If Not hPatientID.Equals(IntPtr.Zero) Then
            patientID = Marshal.PtrToStringUni(hPatientID)
        End If
        hDesc = getDescription(userStf)
        If Not hDesc.Equals(IntPtr.Zero) Then
            descr = Marshal.PtrToStringUni(hDesc)
        End If
        hDate = getCreateDate(userStf)
        If Not hDate.Equals(IntPtr.Zero) Then
            createDate = Marshal.PtrToStringUni(hDate)
        End If
        hTime = getCreateTime(userStf)
        If Not hTime.Equals(IntPtr.Zero) Then
            createTime = Marshal.PtrToStringUni(hTime)
        End If
        ' Must come after initSound, because getSeconds queries the native handle.
        fileLength = getSeconds()
    End Sub

    ''' <summary>
    ''' Builds a detached Tape purely from caller values, with no native session.
    ''' </summary>
    Public Sub New(ByVal sendFilename As String, ByVal workTypeStr As String, ByVal aDescr As String, ByVal priorityStr As String, ByVal aFileSeconds As Integer, ByVal aFileSize As Integer, ByVal aPatientID As String)
        Dim aFileInfo As New FileInfo(sendFilename)

        filename = sendFilename
        filenameOnly = aFileInfo.Name
        ' These use the culture's short date and time formats from the file's creation time, so
        ' their layout can differ from the yy/MM/dd and HH:mm stamps of the first constructor.
        createDate = aFileInfo.CreationTime.ToShortDateString
        createTime = aFileInfo.CreationTime.ToShortTimeString
        workType = workTypeStr
        descr = aDescr
        priority = priorityStr
        fileLength = aFileSeconds
        fileSize = aFileSize
        patientID = aPatientID
        userStf = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Produces the author name, a four-digit year, then two-digit month, day, hour, minute and
    ''' second, and ".wav". Names are unique only to the second for a given author.
    ''' </summary>
    Private Function CreateFilename(ByVal aUserName) As String
        Dim sb As StringBuilder = New StringBuilder
        Dim rightNow As Date = Now
        sb.Append(aUserName)
        sb.Append(Year(rightNow))
        sb.Append(TwoDigits(Month(rightNow)))
        sb.Append(TwoDigits(Day(rightNow)))
        sb.Append(TwoDigits(Hour(rightNow)))
        sb.Append(TwoDigits(Minute(rightNow)))
        sb.Append(TwoDigits(Second(rightNow)))
        sb.Append(".wav")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Pads single digits with a leading zero: 5 gives "05" and 12 gives "12".
    ''' </summary>
    Private Function TwoDigits(ByVal aNumber As Long) As String
        If aNumber > 9 Then
            Return CStr(aNumber)
        Else
            Return "0" & aNumber
        End If
    End Function

    ''' <summary>
    ''' Years from 2000 on collapse to two digits (2007 gives "07"); earlier years keep all four
    ''' digits.
    ''' </summary>
    Private Function TwoDigitYear(ByVal aNumber As Long) As String
        Dim numbersAfterTwoThousand As Long

        If aNumber >= 2000 Then
            numbersAfterTwoThousand = aNumber - 2000
            Return TwoDigits(numbersAfterTwoThousand)
        Else
            Return CStr(aNumber)
        End If
    End Function

    Public Function getSeconds() As Integer
        ' IntPtr.ToInt32 throws OverflowException on a 64-bit process if the native value does not
        ' fit in 32 bits.
        Return getTapeSeconds(userStf).ToInt32()
    End Function

    ''' <summary>
    ''' With a live handle, the native priority is returned. On a detached Tape the stored string is
    ''' parsed instead: an empty string is first replaced with "3", and a non-numeric string yields
    ''' 3.
    ''' </summary>
    Public Function getPriority() As Integer
        Dim p As Integer
        If Not userStf.Equals(IntPtr.Zero) Then
            ' The IntPtr argument makes this call resolve to the native declaration rather than to
            ' this method.
            p = getPriority(userStf).ToInt32
        Else
            If priority = "" Then
                priority = "3"
            End If
            Try
                p = CInt(priority)
            Catch e As Exception
                p = 3
            End Try

        End If
        Return p
    End Function

    Public Function getWorkType() As String
        Return workType
    End Function

    Public Function getPatientID() As String
        Return patientID
    End Function

    Public Function getDescription() As String
        Return descr
    End Function

    Public Function getCreateDate() As String
        Return createDate
    End Function

    Public Function getCreateTime() As String
        Return createTime
    End Function

    ''' <summary>
    ''' An unparsable string sends 2 to the native layer, but the raw string is still stored. On a
    ''' detached Tape, getPriority later parses it again and returns 3; for example, "x" sends 2 but
    ''' later reads back as 3.
    ''' </summary>
    Public Sub setPriority(ByVal aPriority As String)
        Dim newPriority As IntPtr
        Try
            newPriority = CInt(aPriority)
        Catch e As Exception
            newPriority = 2
        End Try
        priority = aPriority
        If Not userStf.Equals(IntPtr.Zero) Then
            setPriority(userStf, newPriority)
        End If
    End Sub

    Public Sub setWorkType(ByVal aWorkType As String)
        workType = aWorkType
    End Sub

    Public Sub setPatientID(ByVal aPatientID As String)
        patientID = aPatientID
    End Sub

    Public Sub setDescription(ByVal aDescr As String)
        descr = aDescr
    End Sub

    Public Sub setChargeCodeKey(ByVal accKey As String)
        chargeCodeKey = accKey
    End Sub

    ''' <summary>
    ''' Hooks the window so the native layer can deliver its messages to it, then arms recording.
    ''' previousSessionLength is reset for the new session.
    ''' </summary>
    Public Sub RecordIt(ByVal hwnd As IntPtr)
        action = ACTION_RECORD
        hookWindowProc(hwnd, userStf)
        SetupAction(userStf, ACTION_RECORD, hwnd)
        previousSessionLength = 0
    End Sub

    ''' <summary>
    ''' Does nothing without a native handle. When the slider sits at its maximum, the position is
    ''' reset to 0 so that playback restarts from the beginning instead of at the end.
    ''' </summary>
    Public Sub playIt(ByVal hwnd As IntPtr, ByVal aSlider As Slider)
        If userStf.Equals(IntPtr.Zero) Then
            Return
        End If

        hookWindowProc(hwnd, userStf)

        If aSlider.value = aSlider.max Then
            setPosition(userStf, 0)
        End If
        SetupAction(userStf, ACTION_PLAY, hwnd)
    End Sub

    Public Sub StopIt()
        StopTheBoard(userStf)
    End Sub

    ''' <summary>
    ''' Zeroing the handle makes the guarded methods no-ops after closing.
    ''' </summary>
    Public Sub Close()
        closeSound(userStf)
        userStf = IntPtr.Zero
    End Sub

    Public Sub setTapePosition(ByVal aPosition As Long)
        If userStf.Equals(IntPtr.Zero) Then
            Return
        End If
        setPosition(userStf, aPosition)
    End Sub

    ''' <summary>
    ''' Reads the level through doAction. Without a handle the function falls through and returns
    ''' the Integer default of 0.
    ''' </summary>
    Public Function getRecordingLevel() As Integer
        If Not userStf.Equals(IntPtr.Zero) Then
            Return doAction(userStf).ToInt32
        End If
    End Function

    ''' <summary>
    ''' Shares the same doAction call as the recording level, so both report the same value.
    ''' </summary>
    Public Function getPlaybackLevel() As Integer
        Return getRecordingLevel()
    End Function

    Public Function getTapePosition() As Long
        Return getPosition(userStf).ToInt32
    End Function

    ''' <summary>
    ''' A negative doAction result is treated as end of playback; each call also drives doAction
    ''' once.
    ''' </summary>
    Public Function hasPlayedToTheEnd() As Boolean
        Return doAction(userStf).ToInt32 < 0
    End Function

    Public Function GetRecordingSessionSeconds() As Integer
        Return GetRecordingSessionSeconds(userStf).ToInt32()

    End Function

    Public Sub flushRecordingBuffers()
        flushRecordingBuffers(userStf)
    End Sub

    Public Function getPosition() As Long
        Return getPosition(userStf).ToInt32()
    End Function

    ''' <summary>
    ''' The rewind is set up and then stepped once immediately through doAction; fastForward follows
    ''' the same order.
    ''' </summary>
    Public Sub rewind(ByVal hwnd As IntPtr)
        SetupAction(userStf, ACTION_REWIND, hwnd)
        doAction(userStf)
    End Sub

    Public Sub fastForward(ByVal hwnd As IntPtr)
        SetupAction(userStf, ACTION_FFWD, hwnd)
        doAction(userStf)
    End Sub

    ''' <summary>
    ''' Pads the author to 42 characters, then adds the eight-character date, the five-character
    ''' time and the text. For a 10-character author, 32 spaces are added, so the string is 55 plus
    ''' Len(text) long, and the length passed is one more, at 56 plus Len(text). An author longer
    ''' than 41 characters gets no padding, which shifts the date and time. On Tapes not made by the
    ''' first constructor, defaultAuthor is Nothing, Len gives 0 and 42 spaces lead.
    ''' </summary>
    Public Sub SetTapeText(ByVal text As String)
        Dim spaces As Integer = authorLength - Len(defaultAuthor) + 2
        Dim fullText As String
        Dim textLen As Long = authorLength + 2 + dateLength + timeLength + Len(text) + 1
        If spaces > 0 Then
            fullText = defaultAuthor & Space(spaces) & createDate & createTime & text
        Else
            fullText = defaultAuthor & createDate & createTime & text
        End If
        SetText(userStf, fullText, New IntPtr(textLen))

    End Sub

    ''' <summary>
    ''' Updates only the stored names; the native session keeps using the file it opened.
    ''' </summary>
    Public Sub setFilename(ByVal aFilename As String)
        Dim aFileInfo As New FileInfo(aFilename)
        filename = aFilename
        filenameOnly = aFileInfo.Name
    End Sub

    ''' <summary>
    ''' Formats fileLength as minutes and seconds, each padded to two digits. For example, 125 gives
    ''' "02:05", and 3725 gives "62:05", because minutes are not wrapped into hours. The return type
    ''' is implicitly Object.
    ''' </summary>
    Public Function tapelengthString()
        Dim minutes As Integer
        Dim seconds As Integer
        Dim minutesString As String
        Dim secondsString As String

        minutes = fileLength \ 60
        seconds = fileLength - minutes * 60
        If minutes < 10 Then
            minutesString = "0" & minutes
        Else
            minutesString = minutes
        End If
        If seconds < 10 Then
            secondsString = "0" & seconds
        Else
            secondsString = seconds
        End If
        tapelengthString = minutesString & ":" & secondsString

    End Function

End Class
