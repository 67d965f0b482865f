' Loads application settings from a line-oriented ini file into public fields, fills the work
' type, priority and patient ID lists from optional side files in the application folder, and
' writes the settings back as a single section. getIniFileValue is the only reader. The list
' loaders point the iniFile field at a side file, read it, then restore the field, so these calls
' must not overlap. setAllIniValues fills every field in a fixed order, writeIniFile rebuilds the
' whole file from those fields, and addPatientID changes the patient list and rewrites the file at
' once. The audio folder is stored in the device registry, and encryption is switched on or off
' through a native library.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections

Public Class IniFile

    ''' <summary>
    ''' Path that getIniFileValue reads and writeIniFile writes. The list loaders swap it to a side
    ''' file and put it back, so between calls it holds the main file.
    ''' </summary>
    Private iniFile As String
    Private appPath As String

    Private ERROR_SUCCESS As IntPtr = 0&
    Private HKEY_CURRENT_USER As IntPtr = &H80000001
    Private HKEY_LOCAL_MACHINE As IntPtr = &H80000002
    Private REG_SZ As IntPtr = 1
    Public KEY_ALL_ACCESS As IntPtr = &H3F

    Private Const INIFILENAME = "VoiceWave.ini"
    Private Const WORK_TYPE_FILENAME As String = "worktype.ini"
    Private Const PRIORITY_FILENAME As String = "priority.ini"
    Private Const PATIENT_FILENAME As String = "patient.ini"
    Private Const CHARGE_CODE_FILENAME As String = "chargecode.ini"

    Private Const CHARGE_CODE As String = "ChargeCode"

    Private Const DEFAULTSECTION = "VoiceWave"
    Private Const SAMPLE_RATE As String = "sampleRate"
    Private Const SAMPLE_SIZE As String = "sampleSize"

    Private Const RECORD_ON_STARTUP As String = "recordOnStartup"

    Private Const USE_GSM As String = "useGSM"

    Private Const YOUR_NAME As String = "Name"

    Private Const WORK_TYPE As String = "WorkType"

    Private Const DEFAULT_WORK_TYPE As String = "DefaultWorkType"

    Private Const DISPLAY_ANIMATION As String = "DisplayAnimation"

    Private Const APPEND_PATIENT_ID As String = "AppendPatientID"

    Private Const PATIENT_ID As String = "PatientID"

    Private Const RECORD_BUTTON As String = "recordButton"
    Private Const PLAY_BUTTON As String = "playButton"
    Private Const REWIND_BUTTON As String = "rewindButton"
    Private Const FF_BUTTON As String = "ffButton"
    Private Const STOP_BUTTON As String = "stopButton"

    Private Const AUDIO_DIR As String = "audioDir"

    Declare Function getOwnerData Lib "rcdrce.dll" Alias _
        "getOwnerData" () As IntPtr
    Declare Function setEncryptionOff Lib "rcdrce.dll" Alias _
        "setEncryptionOff" () As IntPtr
    Declare Function setEncryptionOn Lib "rcdrce.dll" Alias _
        "setEncryptionOn" (ByVal filename As String) As IntPtr

    Declare Function RegOpenKeyEx Lib "coredll" Alias "RegOpenKeyExW" (ByVal hKey _
        As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As IntPtr, ByVal _
        samDesired As IntPtr, ByVal phkResult As IntPtr) As IntPtr
    Declare Function RegQueryValueEx Lib "coredll" Alias "RegQueryValueExW" (ByVal _
        hKey As Long, ByVal lpValueName As String, ByVal lpReserved As Long, ByVal _
        lpType As Long, ByVal lpData As String, ByVal lpcbData As Long) As Long
    Declare Function RegCloseKey Lib "coredll" (ByVal hKey As IntPtr) As IntPtr
    Declare Function RegSetValueExString Lib "coredll" Alias "RegSetValueExW" (ByVal _
        hKey As Long, ByVal lpValueName As String, ByVal Reserved As Long, ByVal _
        dwType As Long, ByVal lpValue As String, ByVal cbData As Long) As Long
    Declare Function RegQueryValueExString Lib "coredll" Alias "RegQueryValueExW" _
        (ByVal hKey As Long, ByVal lpValueName As String, ByVal lpReserved As Long, _
        ByVal lpType As Long, ByVal lpData As String, ByVal lpcbData As Long) As Long

    Public Const MAX_WORK_TYPES As Integer = 200
    ''' <summary>
    ''' VB bounds give 201 elements, but every loop uses indices 0 to 199 only. numberOfWorkTypes
    ''' counts the non-empty entries among those.
    ''' </summary>
    Public workType(MAX_WORK_TYPES) As String
    Public numberOfWorkTypes As Integer

    Public Const MAX_PATIENT_IDS As Integer = 50
    ''' <summary>
    ''' Holds 51 elements, but the loaders and addPatientID use only 0 to 49. After loading, empty
    ''' slots hold "", and addPatientID relies on that to find a free one.
    ''' </summary>
    Public patientIDS(MAX_PATIENT_IDS) As String

    Public Const MAX_PRIORITIES As Integer = 20
    Public priorities(MAX_PRIORITIES) As String
    Public numberOfPriorities As Integer

    Public numberOfParameters As Integer
    ''' <summary>
    ''' Name/value pairs built by setupIniParameters. Indices 0 to 39 are filled, and
    ''' numberOfParameters tells writeIniFile how many to emit.
    ''' </summary>
    Public IniParameter(42) As String
    Public IniValue(42) As String

    Public defaultWorkType As String
    Public defaultAuthor As String

    Public emailTo As String
    Public emailSubject As String
    Public emailBody As String
    Public emailFrom As String
    Public emailServer As String
    Public imagePath As String
    Public audioPath As String
    Public userAbbrev As String
    Public useEmail As String

    Public useSkins As String
    Public createPatientFile As String
    Public encryptKeyFile As String
    Public encryptKeyOn As String

    Public language As String

    Public spsVersion As String
    Public dmsVersion As String
    Public dmsValidated As String
    Public huntVersion As String
    Public portNexusVersion As String
    Public audacityVersion As String
    Public vianetaVersion As String
    Public lanierVersion As String
    Public dictaPDAVersion As String
    Public context As String
    Public doneLoading As Boolean
    Public startLoad As Boolean
    Public sonnetServer As String
    Public sonnetPort As Integer
    Public sonnetUserid As String
    Public sonnetPassword As String
    Public sampleRate As Integer
    Public sampleSize As Integer
    Public recordOnStartup As String
    Public useGSM As String
    Public useAnimation As String
    Public appendPatientID As String
    Public recordButton As Integer
    Public playButton As Integer
    Public rewindButton As Integer
    Public ffButton As Integer
    Public stopButton As Integer
    Public backupFiles As String
    Public backupDays As String

    Private Const EMAIL_TO As String = "emailTo"
    Private Const EMAIL_FROM As String = "emailFrom"
    Private Const EMAIL_SERVER As String = "emailServer"
    Private Const EMAIL_SUBJECT As String = "emailSubject"
    Private Const EMAIL_BODY As String = "emailBody"
    Private Const SKIN_NAME As String = "skinName"
    Private Const USER_ABBREV As String = "userAbbrev"
    Private Const USE_EMAIL As String = "useEmail"
    Private Const USE_SKINS As String = "useSkins"
    Private Const CREATE_PATIENT_FILE As String = "createFileOnPatientSelect"
    Private Const ENCRYPT_KEY_FILE As String = "encryptKeyFile"
    Private Const ENCRYPT_KEY_ON As String = "encryptKeyOn"

    Private Const PRIORITY As String = "priority"
    Private Const SPS As String = "sps"
    Private Const DMS As String = "dms"
    Private Const DMS_VALIDATED As String = "dmsValidated"
    Private Const HUNT As String = "hunt"
    Private Const PORTNEXUS As String = "portNexus"
    Private Const DICTAPDA As String = "dictaPDA"
    Private Const AUDACITY As String = "audacity"
    Private Const VIANETA As String = "vianeta"
    Private Const LANIER As String = "lanier"
    Private Const LANGUAGE_PARM As String = "language"
    Private Const CONTEXT_PARM As String = "context"
    Private Const SONNET_SERVER As String = "server"
    Private Const SONNET_PORT As String = "port"
    Private Const SONNET_USERID As String = "userid"
    Private Const SONNET_PASSWORD As String = "pass"

    Private Const BACKUP_FILES As String = "backup"
    Private Const BACKUP_DAYS As String = "backupDays"
    ''' <summary>
    ''' Only stores the two paths; no file is read until setAllIniValues or a getter runs.
    ''' </summary>
    Public Sub New(ByVal aFile As String, ByVal anAppPath As String)
        iniFile = aFile
        appPath = anAppPath
    End Sub 'New
    ''' <summary>
    ''' Returns defaultValue when the file is missing, the section header is not found, or the value
    ''' is empty. An empty sectionName means the file has no header, so keys are looked up from the
    ''' first line.
    ''' </summary>
    Public Function getIniFileValue(ByVal sectionName As String, _
        ByVal parameterName As String, ByVal defaultValue As String) As String

        Dim returnValue As String
        Dim sectionHeader As String
        Dim cLine As String
        returnValue = defaultValue

        sectionHeader = "[" & sectionName & "]"
        If Not File.Exists(iniFile) Then
            Return defaultValue
        End If


        '    Open the ini file
        Dim sr As New StreamReader(iniFile)

        ' With sectionName "" the header is "[]". Seeding cLine with it makes the first test match
        ' without consuming a line, so the parameter search starts at line one.
        If Len(sectionName) = 0 Then
            cLine = sectionHeader
        Else
            cLine = sr.ReadLine()
        End If

        While Not cLine Is Nothing
            ' Header lines must match exactly, including case, with no surrounding spaces.
            If cLine = sectionHeader Then
                ' The parameter search continues on the same reader, from the line after the
                ' header.
                returnValue = getParameterValue(sr, parameterName)
                If returnValue = "" Then
                    returnValue = defaultValue
                End If
                Exit While
            End If
            cLine = sr.ReadLine()
        End While
        sr.Close()
        Return returnValue
    End Function

    ''' <summary>
    ''' Scans forward from the reader's current position for the first line of the form name=value.
    ''' Returns everything after the first "=", or "" when no line matches.
    ''' </summary>
    Private Function getParameterValue(ByVal aStreamReader As StreamReader, _
        ByVal parameterName As String) As String

        Dim cLine As String
        Dim testString As String

        Dim returnValue As String
        returnValue = ""

        Dim myLen As Long

        cLine = aStreamReader.ReadLine()

        While Not cLine Is Nothing
            myLen = Len(parameterName)
            testString = Mid(cLine, 1, myLen)
            ' A prefix match alone is not enough. For parameterName "WorkType1", the line
            ' "WorkType10=Fax" has the prefix but its tenth character is "0", not "=", so it is
            ' skipped; only "WorkType1=..." is accepted.
            If testString = parameterName Then
                If (Len(cLine) > Len(parameterName)) And _
                    (Mid(cLine, Len(parameterName) + 1, 1) = "=") Then
                    ' For "sampleRate=22" with a 10-character name, Len is 13, so the right 13 -
                    ' 11 = 2 characters, "22", are returned. Spaces around "=" are kept, not
                    ' trimmed.
                    returnValue = Right(cLine, Len(cLine) - (Len(parameterName) + 1))
                    Exit While
                End If
            End If
            cLine = aStreamReader.ReadLine()
        End While
        Return returnValue
    End Function

    ''' <summary>
    ''' Asks the native library for the device owner and reads the returned pointer as a Unicode
    ''' string. A zero pointer or any exception from the call yields "no name".
    ''' </summary>
    Public Function getPocketPCOwner() As String
        Try
            Dim res As IntPtr = getOwnerData()
            If Not res.Equals(0) Then
                Return Marshal.PtrToStringUni(res)
            Else
                Return "no name"
            End If
        Catch ex As Exception
            Return "no name"
        End Try


    End Function

    ''' <summary>
    ''' Must run before the fields are used or written. spsVersion is read before getAudioDir
    ''' because it picks the registry key, and setEncryptionSettings comes last because it needs
    ''' encryptKeyOn and encryptKeyFile.
    ''' </summary>
    Public Sub setAllIniValues()

        defaultAuthor = Trim(getIniFileValue(DEFAULTSECTION, YOUR_NAME, ""))
        ' A blank name or the exact text "No Name" falls back to the device owner, and a blank
        ' owner ends as "No Name". A failed owner lookup gives "no name", which is kept as is.
        If Trim(defaultAuthor) = "" Or defaultAuthor = "No Name" Then
            defaultAuthor = Trim(getPocketPCOwner())
            If defaultAuthor = "" Then
                defaultAuthor = "No Name"
            End If
        End If
        defaultWorkType = getIniFileValue(DEFAULTSECTION, DEFAULT_WORK_TYPE, "")

        Dim sampleRateString As String = getIniFileValue(DEFAULTSECTION, SAMPLE_RATE, "11")
        Dim sampleSizeString As String = getIniFileValue(DEFAULTSECTION, SAMPLE_SIZE, "16")

        ' Implicit string-to-Integer conversion; with the defaults the fields become 11 and 16.
        sampleRate = sampleRateString
        sampleSize = sampleSizeString

        Dim workTypeFile As String
        ' Set the work types
        numberOfWorkTypes = 0

        ' The side file has no section header and numbers its keys from 0 (WorkType0 to
        ' WorkType199). The main file keeps them under DEFAULTSECTION numbered from 1, the form
        ' that writeIniFile produces.
        workTypeFile = appPath + "\" + WORK_TYPE_FILENAME
        If File.Exists(workTypeFile) Then
            Dim origFile As String = iniFile
            iniFile = workTypeFile
            Dim i As Integer
            ' Each getIniFileValue call reopens and rescans the file, so this loop reads it 200
            ' times.
            For i = 0 To MAX_WORK_TYPES - 1
                workType(i) = getIniFileValue("", WORK_TYPE + CStr(i), "").Trim
                If workType(i) <> "" Then
                    numberOfWorkTypes = numberOfWorkTypes + 1
                End If
            Next
            iniFile = origFile

        Else
            Dim i As Integer
            For i = 0 To MAX_WORK_TYPES - 1
                workType(i) = getIniFileValue(DEFAULTSECTION, WORK_TYPE + CStr(i + 1), "").Trim
                If workType(i) <> "" Then
                    numberOfWorkTypes = numberOfWorkTypes + 1
                End If
            Next
        End If


        ' The built-in list is used only when no entry was found. numberOfWorkTypes stays 0, so
        ' writeIniFile does not save this list.
        If (numberOfWorkTypes <= 0) Then
            workType(0) = "Letter"
            workType(1) = "Memo"
            workType(2) = "Fax"
            workType(3) = "Report"
            workType(4) = "Lease"
            workType(5) = "Private"
            workType(6) = "Agenda"
            workType(7) = "Credit"
            workType(8) = "Document"
            workType(9) = "Filenote"
            workType(10) = "Form"
            workType(11) = "Invoice"
            workType(12) = "Label"
            workType(13) = "Laser Form"
            workType(14) = "Minutes"
            workType(15) = "Precedent"
            workType(16) = "Statement"
            workType(17) = "Other"
        End If
        ' Patient IDs come from their own side file or from the main file, with the same numbering
        ' rule as work types.
        getPatientIDsFromIniFile()
        Dim priorityFile As String
        numberOfPriorities = 0

        priorityFile = appPath + "\" + PRIORITY_FILENAME
        If File.Exists(priorityFile) Then
            Dim origFile As String = iniFile
            iniFile = priorityFile
            Dim i As Integer
            For i = 0 To MAX_PRIORITIES - 1
                priorities(i) = getIniFileValue("", PRIORITY + CStr(i), "").Trim
                If priorities(i) <> "" Then
                    numberOfPriorities = numberOfPriorities + 1
                End If
            Next
            iniFile = origFile
        Else
            Dim i As Integer
            For i = 0 To MAX_PRIORITIES - 1
                priorities(i) = getIniFileValue(DEFAULTSECTION, PRIORITY + CStr(i + 1), "")
                If priorities(i) <> "" Then
                    numberOfPriorities = numberOfPriorities + 1
                End If
            Next
        End If


        recordOnStartup = getIniFileValue(DEFAULTSECTION, RECORD_ON_STARTUP, "N")

        useGSM = getIniFileValue(DEFAULTSECTION, USE_GSM, "Y")

        useAnimation = getIniFileValue(DEFAULTSECTION, DISPLAY_ANIMATION, "Y")

        appendPatientID = getIniFileValue(DEFAULTSECTION, APPEND_PATIENT_ID, "N")
        getButtonValues()

        spsVersion = getIniFileValue(DEFAULTSECTION, SPS, "0")
        dmsVersion = getIniFileValue(DEFAULTSECTION, DMS, "0")
        dmsValidated = getIniFileValue(DEFAULTSECTION, DMS_VALIDATED, "0")

        ' getAudioDir returns Nothing when the key exists but has no audioDir value. VB compares a
        ' Nothing string equal to "", so that case also takes the fallback below.
        audioPath = getAudioDir()
        ' On a first start the registry has no audio folder: setAudioDir creates its key and
        ' stores this fallback there.
        If audioPath = "" Then
            audioPath = appPath + "\audio"
            setAudioDir(audioPath)
        End If


        emailTo = getIniFileValue(DEFAULTSECTION, EMAIL_TO, "")
        emailFrom = getIniFileValue(DEFAULTSECTION, EMAIL_FROM, "")
        emailServer = getIniFileValue(DEFAULTSECTION, EMAIL_SERVER, "")
        emailSubject = getIniFileValue(DEFAULTSECTION, EMAIL_SUBJECT, "Dictation Job")
        emailBody = getIniFileValue(DEFAULTSECTION, EMAIL_BODY, "See attached audio file.")
        userAbbrev = getIniFileValue(DEFAULTSECTION, USER_ABBREV, "unregistered")
        useEmail = getIniFileValue(DEFAULTSECTION, USE_EMAIL, "1")
        useSkins = getIniFileValue(DEFAULTSECTION, USE_SKINS, "1")
        createPatientFile = getIniFileValue(DEFAULTSECTION, CREATE_PATIENT_FILE, "0")
        encryptKeyFile = getIniFileValue(DEFAULTSECTION, ENCRYPT_KEY_FILE, "")
        encryptKeyOn = getIniFileValue(DEFAULTSECTION, ENCRYPT_KEY_ON, "0")

        huntVersion = getIniFileValue(DEFAULTSECTION, HUNT, "0")
        portNexusVersion = getIniFileValue(DEFAULTSECTION, PORTNEXUS, "0")
        audacityVersion = getIniFileValue(DEFAULTSECTION, AUDACITY, "0")
        vianetaVersion = getIniFileValue(DEFAULTSECTION, VIANETA, "0")
        lanierVersion = getIniFileValue(DEFAULTSECTION, LANIER, "0")

        dictaPDAVersion = getIniFileValue(DEFAULTSECTION, DICTAPDA, "0")
        ' Depends on dictaPDAVersion, read on the line before. isFrench treats "2" as its
        ' language, so when isDictaPDAVersion is true the default becomes "2".
        If isDictaPDAVersion() Then
            language = getIniFileValue(DEFAULTSECTION, LANGUAGE_PARM, "2")
        Else
            language = getIniFileValue(DEFAULTSECTION, LANGUAGE_PARM, "1")
        End If
        context = getIniFileValue(DEFAULTSECTION, CONTEXT_PARM, "Avocat / Français / 510.024 - Inst001")

        sonnetServer = getIniFileValue(DEFAULTSECTION, SONNET_SERVER, "")
        ' The string default "8080" is converted implicitly to Integer.
        sonnetPort = getIniFileValue(DEFAULTSECTION, SONNET_PORT, "8080")
        sonnetUserid = getIniFileValue(DEFAULTSECTION, SONNET_USERID, "")
        sonnetPassword = getIniFileValue(DEFAULTSECTION, SONNET_PASSWORD, "")
        backupFiles = getIniFileValue(DEFAULTSECTION, BACKUP_FILES, "0")
        backupDays = getIniFileValue(DEFAULTSECTION, BACKUP_DAYS, "3")

        ' Runs last, so a key file found in the application folder replaces encryptKeyFile before
        ' writeIniFile can save it.
        setEncryptionSettings()
    End Sub
    ''' <summary>
    ''' The key path depends on isSPSVersion, so spsVersion must be loaded first. A missing key
    ''' gives "", a missing value gives Nothing, and any exception gives a fixed default folder.
    ''' </summary>
    Public Function getAudioDir() As String
        Try
            Dim regKey As OpenNETCF.Win32.RegistryKey

            If isSPSVersion() Then
                regKey = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey("Software\Apps\Dorvenex DMS Freedom")
            Else
                regKey = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey("Software\Apps\JallaVia Corp. OPUS")
            End If

            If regKey Is Nothing Then
                Return ""
            End If

            Dim audioDir As String = regKey.GetValue(AUDIO_DIR)


            regKey.Close()
            Return audioDir
        Catch ex As Exception
            Return "\Program Files\Opus\audio"
        End Try
    End Function

    ''' <summary>
    ''' Opens the key writable, creating it when it is missing. Any failure is swallowed and
    ''' leaves audioPath unchanged.
    ''' </summary>
    Public Sub setAudioDir(ByVal anAudioDir As String)
        Dim regKey As OpenNETCF.Win32.RegistryKey
        Try
            If isSPSVersion() Then
                regKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("Software\Apps\Dorvenex DMS Freedom")
            Else
                regKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("Software\Apps\JallaVia Corp. OPUS")
            End If

            If regKey Is Nothing Then
                Exit Sub
            End If
            regKey.SetValue(AUDIO_DIR, anAudioDir)
            regKey.Close()
            audioPath = anAudioDir
        Catch exp As Exception
            If Not regKey Is Nothing Then
                regKey.Close()
            End If
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Reads the registry again rather than using audioPath.
    ''' </summary>
    Public Function getBackupDir() As String
        ' For an audio folder of "\My Documents\audio" the result is "\My Documents\audio\backup".
        ' With no registry value the result is just "\backup".
        Return getAudioDir() & "\backup"
    End Function

    ''' <summary>
    ''' The file stores each button as an index, and the field holds index + 193. With the defaults,
    ''' fast-forward, play, rewind, stop and record get 193, 194, 195, 196 and 197.
    ''' </summary>
    Private Sub getButtonValues()
        Dim firstButton As Integer = 193
        Dim temp As String

        temp = getIniFileValue(DEFAULTSECTION, FF_BUTTON, "0")
        ' temp is a string from the file and is converted implicitly to the Integer parameter, so
        ' a non-numeric value raises a cast exception here.
        ffButton = getButtonValueFromIndex(temp)
        temp = getIniFileValue(DEFAULTSECTION, PLAY_BUTTON, "1")
        playButton = getButtonValueFromIndex(temp)
        temp = getIniFileValue(DEFAULTSECTION, REWIND_BUTTON, "2")
        rewindButton = getButtonValueFromIndex(temp)
        temp = getIniFileValue(DEFAULTSECTION, STOP_BUTTON, "3")
        stopButton = getButtonValueFromIndex(temp)
        temp = getIniFileValue(DEFAULTSECTION, RECORD_BUTTON, "4")
        recordButton = getButtonValueFromIndex(temp)

    End Sub

    ''' <summary>
    ''' Inverse of getButtonValueFromIndex, used by setupIniParameters so the file keeps the index
    ''' form (197 becomes 4). No return type is declared, so the result comes back as Object.
    ''' </summary>
    Public Function getButtonIndex(ByVal aButtonValue As Integer)
        Return (aButtonValue - 193)
    End Function

    Public Function getButtonValueFromIndex(ByVal aButtonIndex As Integer)
        Return (aButtonIndex + 193)
    End Function

    ''' <summary>
    ''' Each of these flags is true only for the exact string "1". Because values are not trimmed on
    ''' read, "Y" or " 1" reads as false.
    ''' </summary>
    Public Function isDictaPDAVersion() As Boolean
        Return dictaPDAVersion = "1"
    End Function
    Public Function isPortnexus() As Boolean
        Return portNexusVersion = "1"
    End Function

    Public Function isSPSVersion() As Boolean
        Return spsVersion = "1"
    End Function

    Public Function isDMSVersion() As Boolean
        Return dmsVersion = "1"
    End Function


    ''' <summary>
    ''' When encryptKeyOn is "0", encryption is turned off and any error from that call is ignored.
    ''' Otherwise the configured key file is used if it exists, else the first *.pvk file
    ''' Directory.GetFiles returns from the application folder. With neither, encryption is turned
    ''' off.
    ''' </summary>
    Private Sub setEncryptionSettings()
        Dim keyFileExists As Boolean
        Dim pvkArr As String()
        If encryptKeyOn = "0" Then
            Try
                setEncryptionOff()
            Catch ex As Exception

            End Try
            Exit Sub
        End If
        If encryptKeyFile <> "" Then
            keyFileExists = (New FileInfo(encryptKeyFile)).Exists
        End If
        If Not keyFileExists Then
            ' A path that no longer exists is cleared so that the folder search below runs and
            ' writeIniFile does not save the old path.
            encryptKeyFile = ""
        End If
        If encryptKeyFile = "" Then
            pvkArr = Directory.GetFiles(appPath, "*.pvk")
            If pvkArr.Length > 0 Then
                encryptKeyFile = pvkArr(0)
            End If
        End If
        If encryptKeyFile = "" Then
            ' These calls are outside a Try, unlike the one above, so an exception from the native
            ' library here passes up to setAllIniValues.
            setEncryptionOff()
        Else
            setEncryptionOn(encryptKeyFile)
        End If

    End Sub

    ''' <summary>
    ''' Splits at the first ";" only. "Name;Width;Extra" gives "Name" here and "Width;Extra" from
    ''' getColumn2FromIniLine. A line with no ";" gives the whole line here and "" there.
    ''' </summary>
    Public Function getColumn1FromIniLine(ByVal aLine As String) As String
        Dim col As Integer
        col = InStr(1, aLine, ";")
        If col > 0 Then
            Return Left(aLine, col - 1)
        Else
            Return aLine
        End If
    End Function

    Public Function getColumn2FromIniLine(ByVal aLine As String) As String
        Dim col As Integer
        col = InStr(1, aLine, ";")
        If col > 0 Then
            Return Right(aLine, Len(aLine) - col)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads whatever file iniFile points to, skips blank lines, and builds a ColumnList from the
    ''' two parts of each remaining line. The file must exist, since there is no existence check
    ''' here as there is in getIniFileValue.
    ''' </summary>
    Public Function getAllColumns() As ArrayList
        '    Open the app configuration file in INI file format
        Dim sr As New StreamReader(iniFile)
        Dim col1 As String
        Dim col2 As String
        Dim retList As New ArrayList()
        '    Read the app's columns from the file
        Dim s As String = sr.ReadLine()
        While Not s Is Nothing
            If s <> "" Then
                col1 = getColumn1FromIniLine(s)
                col2 = getColumn2FromIniLine(s)
                Dim cInfo As New ColumnList(col1, col2)
                retList.Add(cInfo)
            End If
            s = sr.ReadLine()
        End While
        sr.Close()
        Return retList

    End Function
    Public Function isFrench() As Boolean
        Return language = "2"
    End Function

    ''' <summary>
    ''' Called only by writeIniFile. Besides filling the arrays, it changes state: a non-empty
    ''' sonnetUserid replaces defaultAuthor before that is saved under Name.
    ''' </summary>
    Private Sub setupIniParameters()
        numberOfParameters = 40

        IniParameter(0) = SAMPLE_RATE
        IniValue(0) = sampleRate
        IniParameter(1) = SAMPLE_SIZE
        IniValue(1) = sampleSize

        ' The And is not short-circuited, but VB compares a Nothing string equal to "", so a
        ' Nothing sonnetUserid simply fails the test.
        If Not (sonnetUserid Is Nothing) And sonnetUserid <> "" Then
            defaultAuthor = sonnetUserid
        End If
        IniParameter(2) = YOUR_NAME
        IniValue(2) = Trim(defaultAuthor)

        IniParameter(3) = DEFAULT_WORK_TYPE
        IniValue(3) = Trim(defaultWorkType)

        IniParameter(4) = RECORD_ON_STARTUP
        IniValue(4) = recordOnStartup

        IniParameter(5) = USE_GSM
        IniValue(5) = useGSM

        IniParameter(6) = DISPLAY_ANIMATION
        IniValue(6) = useAnimation

        IniParameter(7) = APPEND_PATIENT_ID
        IniValue(7) = appendPatientID

        IniParameter(8) = RECORD_BUTTON
        ' Buttons are saved as indices: a recordButton of 197 is written as 4, which
        ' getButtonValues turns back into 197 on the next load.
        IniValue(8) = getButtonIndex(recordButton)
        IniParameter(9) = PLAY_BUTTON
        IniValue(9) = getButtonIndex(playButton)
        IniParameter(10) = REWIND_BUTTON
        IniValue(10) = getButtonIndex(rewindButton)
        IniParameter(11) = FF_BUTTON
        IniValue(11) = getButtonIndex(ffButton)
        IniParameter(12) = STOP_BUTTON
        IniValue(12) = getButtonIndex(stopButton)

        IniParameter(13) = EMAIL_TO
        IniValue(13) = emailTo
        IniParameter(14) = EMAIL_SUBJECT
        IniValue(14) = emailSubject
        IniParameter(15) = EMAIL_BODY
        IniValue(15) = emailBody
        IniParameter(16) = USER_ABBREV
        IniValue(16) = userAbbrev
        IniParameter(17) = USE_SKINS
        IniValue(17) = useSkins
        IniParameter(18) = CREATE_PATIENT_FILE
        IniValue(18) = createPatientFile
        IniParameter(19) = ENCRYPT_KEY_ON
        IniValue(19) = encryptKeyOn
        IniParameter(20) = ENCRYPT_KEY_FILE
        IniValue(20) = encryptKeyFile

        IniParameter(21) = HUNT
        IniValue(21) = huntVersion
        IniParameter(22) = PORTNEXUS
        IniValue(22) = portNexusVersion
        IniParameter(23) = DICTAPDA
        IniValue(23) = dictaPDAVersion
        IniParameter(24) = AUDACITY
        IniValue(24) = audacityVersion
        IniParameter(25) = LANIER
        IniValue(25) = lanierVersion

        IniParameter(26) = LANGUAGE_PARM
        IniValue(26) = language
        IniParameter(27) = CONTEXT_PARM
        IniValue(27) = context

        IniParameter(28) = USE_EMAIL
        IniValue(28) = useEmail

        'Sonnet Server
        IniParameter(29) = SONNET_SERVER
        IniValue(29) = sonnetServer
        IniParameter(30) = SONNET_USERID
        IniValue(30) = sonnetUserid
        IniParameter(31) = SONNET_PORT
        IniValue(31) = sonnetPort
        IniParameter(32) = SONNET_PASSWORD
        IniValue(32) = sonnetPassword

        IniParameter(33) = DMS_VALIDATED
        IniValue(33) = dmsValidated

        IniParameter(34) = DMS
        IniValue(34) = dmsVersion
        IniParameter(35) = SPS
        IniValue(35) = spsVersion

        IniParameter(36) = EMAIL_SERVER
        IniValue(36) = emailServer
        IniParameter(37) = EMAIL_FROM
        IniValue(37) = emailFrom

        IniParameter(38) = BACKUP_FILES
        IniValue(38) = backupFiles
        IniParameter(39) = BACKUP_DAYS
        IniValue(39) = backupDays
    End Sub

    ''' <summary>
    ''' Replaces the whole file with one DEFAULTSECTION header and the 40 parameters. Then it writes
    ''' the non-empty work types, patient IDs and priorities numbered from 1, the form the loaders'
    ''' main-file branches read. Side files are never written.
    ''' </summary>
    Public Sub writeIniFile()

        Dim i As Integer
        '   Open a StreamWriter to the file
        Dim sw As StreamWriter = New StreamWriter(iniFile)
        ' Used to create the ini buffer
        setupIniParameters()

        ' This literal equals DEFAULTSECTION, so getIniFileValue finds the section again on the
        ' next load.
        sw.WriteLine("[VoiceWave]")

        For i = 0 To numberOfParameters - 1
            sw.WriteLine(IniParameter(i) & "=" & IniValue(i))
        Next

        If isSPSVersion() Then
            sw.WriteLine("sps=1")
        End If

        For i = 0 To MAX_WORK_TYPES - 1
            ' With numberOfWorkTypes at 0, the built-in default list is skipped. The file then
            ' keeps no work types, and the defaults are rebuilt on the next load.
            If workType(i) <> "" And numberOfWorkTypes > 0 Then
                sw.WriteLine(WORK_TYPE & CStr(i + 1) & "=" & workType(i))
            End If
        Next

        For i = 0 To MAX_PATIENT_IDS - 1
            If patientIDS(i) <> "" Then
                ' Slot 0 is written as PatientID1, matching the main-file branch of
                ' getPatientIDsFromIniFile.
                sw.WriteLine(PATIENT_ID & CStr(i + 1) & "=" & patientIDS(i))
            End If
        Next

        For i = 0 To MAX_PRIORITIES - 1
            If priorities(i) <> "" Then
                sw.WriteLine(PRIORITY & CStr(i + 1) & "=" & priorities(i))
            End If
        Next
        sw.Close()

    End Sub

    ''' <summary>
    ''' Reads all 50 slots each time and leaves "" where no value exists. No count is kept, so empty
    ''' slots are what mark free space for addPatientID.
    ''' </summary>
    Public Sub getPatientIDsFromIniFile()
        Dim patientFile As String

        patientFile = appPath & "\" & PATIENT_FILENAME
        If File.Exists(patientFile) Then
            Dim origFile As String = iniFile
            iniFile = patientFile
            Dim patientI As Integer
            For patientI = 0 To MAX_PATIENT_IDS - 1
                patientIDS(patientI) = getIniFileValue("", PATIENT_ID & CStr(patientI), "").Trim
            Next
            iniFile = origFile
        Else
            Dim patientI As Integer
            For patientI = 0 To MAX_PATIENT_IDS - 1
                patientIDS(patientI) = getIniFileValue(DEFAULTSECTION, PATIENT_ID & CStr(patientI + 1), "")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshes from the side file only. Without worktype.ini, the count is reset to 0 but the
    ''' array is left untouched.
    ''' </summary>
    Public Sub getWorktypesFromIniFile()

        Dim i As Integer
        Dim workTypeFile As String
        ' Set the work types
        numberOfWorkTypes = 0
        Dim origFile As String
        workTypeFile = appPath & "\" & WORK_TYPE_FILENAME
        If File.Exists(workTypeFile) Then
            origFile = iniFile
            iniFile = workTypeFile
            For i = 0 To MAX_WORK_TYPES - 1
                workType(i) = getIniFileValue("", WORK_TYPE & CStr(i), "").Trim
                If workType(i) <> "" Then
                    numberOfWorkTypes = numberOfWorkTypes + 1
                End If
            Next
            iniFile = origFile
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as getWorktypesFromIniFile, applied to priority.ini and numberOfPriorities.
    ''' </summary>
    Public Sub getPrioritiesFromIniFile()
        Dim i As Integer
        Dim priorityFile As String

        numberOfPriorities = 0
        Dim origFile As String

        priorityFile = appPath & "\" & PRIORITY_FILENAME
        If File.Exists(priorityFile) Then
            origFile = iniFile
            iniFile = priorityFile
            For i = 0 To MAX_PRIORITIES - 1
                priorities(i) = getIniFileValue("", PRIORITY & CStr(i), "").Trim
                If priorities(i) <> "" Then
                    numberOfPriorities = numberOfPriorities + 1
                End If
            Next
            iniFile = origFile
        End If


    End Sub


    ''' <summary>
    ''' Adds the ID if it is not already present, using an exact, case-sensitive comparison. It then
    ''' rewrites the whole ini file, even when the ID was already there.
    ''' </summary>
    Public Sub addPatientID(ByVal aPatientID As String)
        Dim i As Integer
        Dim found As Boolean
        found = False
        For i = 0 To MAX_PATIENT_IDS - 1
            If Not (patientIDS(i) Is Nothing) AndAlso patientIDS(i).Equals(aPatientID) Then
                found = True
            End If
        Next
        If Not found Then
            Dim freeSlot As Integer
            ' Searches only slots 0 to 49 for "". Slots still Nothing because
            ' getPatientIDsFromIniFile has not run do not equal "" under Array.IndexOf, so such a
            ' list is treated as full.
            freeSlot = Array.IndexOf(patientIDS, "", 0, MAX_PATIENT_IDS)
            ' When full, the entry at index 0 is dropped. With P1 to P50 in slots 0 to 49, P2 to
            ' P50 move to slots 0 to 48 and the new ID goes into slot 49.
            If freeSlot < 0 Then
                'store in the last spot
                'shift everything down one.
                Dim tempPatientIDX(MAX_PATIENT_IDS) As String
                Array.Copy(patientIDS, 1, tempPatientIDX, 0, MAX_PATIENT_IDS - 1)
                Array.Copy(tempPatientIDX, patientIDS, MAX_PATIENT_IDS - 1)
                patientIDS(MAX_PATIENT_IDS - 1) = aPatientID
            Else
                patientIDS(freeSlot) = aPatientID
            End If
        End If
        ' Saves to iniFile, so IDs loaded from patient.ini end up in the main file as PatientID1
        ' onward.
        writeIniFile()

    End Sub


End Class
