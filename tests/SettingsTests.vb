''' <summary>
''' The settings every job rests on, read and written through IniFile as the recorder form does:
''' VoiceWave.ini in the program folder and the side files worktype.ini, priority.ini and
''' patient.ini beside it.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Each call replaces any earlier file of that name, so a test can rewrite one settings file
    ''' between two loads and see only the new lines.
    ''' </summary>
    Private Shared Sub writeFile(ByVal appPath As String, ByVal name As String, ByVal ParamArray lines As String())
        File.WriteAllLines(Path.Combine(appPath, name), lines)
    End Sub

    <Fact>
    Public Sub aValueIsReadOnlyFromItsOwnSectionOnAnExactKeyMatch()
        Dim appPath As String = newAppFolder()
        ' The [Other] section holds emailTo and userid, yet both read back empty, so only keys
        ' under [VoiceWave] count; "Name = spaced" and "Names=plural" are not taken as Name, so
        ' only "Name=Dr Who" sets the author.
        writeFile(appPath, "VoiceWave.ini", "[Other]", "emailTo=other@example.com", "userid=intruder",
                  "[VoiceWave]", "Name = spaced", "Names=plural", "Name=Dr Who",
                  "WorkType10=Ten", "WorkType1=One")
        Dim settings As IniFile = IniFileTests.loadIni(appPath)
        Assert.Equal("Dr Who", settings.defaultAuthor)
        ' The main file counts from one, so WorkType1 fills index 0 and WorkType10 fills index 9;
        ' "WorkType1" is not matched as a prefix of "WorkType10".
        Assert.Equal("One", settings.workType(0))
        Assert.Equal("Ten", settings.workType(9))
        Assert.Equal("", settings.emailTo)
        Assert.Equal("", settings.sonnetUserid)
    End Sub

    <Fact>
    Public Sub sideFilesComeFirstAndCountFromZeroWhileTheMainFileCountsFromOne()
        Dim appPath As String = newAppFolder()
        ' The side files number their entries from zero: WorkType0 lands at index 0.
        writeFile(appPath, "worktype.ini", "WorkType0=Consult", "WorkType1=Referral")
        writeFile(appPath, "priority.ini", "priority0=Stat", "priority1=Routine", "priority2=Later")
        writeFile(appPath, "patient.ini", "PatientID0=P0")
        Dim settings As IniFile = IniFileTests.loadIni(appPath)
        Assert.Equal("Consult", settings.workType(0))
        Assert.Equal("Stat", settings.priorities(0))
        Assert.Equal("P0", settings.patientIDS(0))

        ' The main file now names its own lists too, but each side file still decides its whole
        ' list.
        writeFile(appPath, "VoiceWave.ini", "[VoiceWave]", "WorkType0=MainZero", "WorkType1=MainOne", "WorkType2=MainTwo",
                  "priority0=MainZero", "priority1=Urgent", "PatientID0=M0", "PatientID1=M1")
        settings = IniFileTests.loadIni(appPath)
        ' Index 1 holds Referral, not anything from the main file, and index 2 stays empty, so the
        ' two sources are never merged; the count is the side file's two entries.
        Assert.Equal(New String() {"Consult", "Referral", ""}, New String() {settings.workType(0), settings.workType(1), settings.workType(2)})
        Assert.Equal(2, settings.numberOfWorkTypes)
        Assert.Equal(New String() {"Stat", "Routine", "Later"}, New String() {settings.priorities(0), settings.priorities(1), settings.priorities(2)})
        Assert.Equal(3, settings.numberOfPriorities)
        ' patient.ini has one line, so index 1 stays empty even though the main file names
        ' PatientID1.
        Assert.Equal("P0", settings.patientIDS(0))
        Assert.Equal("", settings.patientIDS(1))

        ' With the side files gone, the main file becomes the only source for all three lists.
        For Each sideFile As String In New String() {"worktype.ini", "priority.ini", "patient.ini"}
            File.Delete(Path.Combine(appPath, sideFile))
        Next
        settings = IniFileTests.loadIni(appPath)
        ' WorkType0=MainZero is dropped because the main file starts at one; WorkType1 and
        ' WorkType2 fill indices 0 and 1, giving a count of 2.
        Assert.Equal(New String() {"MainOne", "MainTwo", ""}, New String() {settings.workType(0), settings.workType(1), settings.workType(2)})
        Assert.Equal(2, settings.numberOfWorkTypes)
        ' Likewise priority0 and PatientID0 are skipped: priority1 becomes index 0 with a count of
        ' 1, and PatientID1 becomes index 0.
        Assert.Equal("Urgent", settings.priorities(0))
        Assert.Equal(1, settings.numberOfPriorities)
        Assert.Equal("M1", settings.patientIDS(0))
    End Sub

    <Fact>
    Public Sub withoutASettingsFileTheDefaultsHold()
        Dim appPath As String = newAppFolder()
        Dim settings As IniFile = IniFileTests.loadIni(appPath)
        Assert.Equal("Y", settings.useGSM)
        Assert.Equal(8080, settings.sonnetPort)
        Assert.Equal("1", settings.language)
        Assert.Equal("3", settings.backupDays)
        ' The count stays 0 while the default names fill indices 0 to 17, so the count tracks
        ' loaded entries, not the filled slots.
        Assert.Equal(0, settings.numberOfWorkTypes)
        Assert.Equal("Letter", settings.workType(0))
        Assert.Equal("Memo", settings.workType(1))
        Assert.Equal("Other", settings.workType(17))
        Assert.Equal("", settings.workType(18))
        ' The default audio folder is the program folder joined with a backslash.
        Assert.Equal(appPath & "\audio", settings.audioPath)
    End Sub

    <Fact>
    Public Sub savedSettingsReadBackTheSame()
        Dim appPath As String = newAppFolder()
        writeFile(appPath, "VoiceWave.ini", "[VoiceWave]", "Name=Dr Who", "WorkType1=Memo", "WorkType2=Letter", "WorkType5=Fax",
                  "priority1=High", "priority2=Low")
        Dim settings As IniFile = IniFileTests.loadIni(appPath)
        settings.sonnetServer = "127.0.0.1"
        settings.sonnetPort = 9090
        settings.sonnetUserid = "doctor"
        settings.emailTo = "office@example.com"
        settings.backupFiles = "1"
        settings.language = "2"
        ' The save goes to VoiceWave.ini in the same folder, which the next load reads back.
        settings.writeIniFile()

        Dim reread As IniFile = IniFileTests.loadIni(appPath)
        Assert.Equal("127.0.0.1", reread.sonnetServer)
        Assert.Equal(9090, reread.sonnetPort)
        Assert.Equal("doctor", reread.sonnetUserid)
        ' After the save the author reads back as the Sonnet user id, not as the Name that was
        ' loaded.
        Assert.Equal("doctor", reread.defaultAuthor)
        Assert.Equal("office@example.com", reread.emailTo)
        Assert.Equal("1", reread.backupFiles)
        Assert.Equal("2", reread.language)
        ' WorkType1, 2 and 5 land at indices 0, 1 and 4; the count is 3, the number of entries,
        ' not the highest index 5.
        Assert.Equal(3, reread.numberOfWorkTypes)
        Assert.Equal(New String() {"Memo", "Letter", "Fax"}, New String() {reread.workType(0), reread.workType(1), reread.workType(4)})
        Assert.Equal(2, reread.numberOfPriorities)
        Assert.Equal(New String() {"High", "Low"}, New String() {reread.priorities(0), reread.priorities(1)})
    End Sub

    <Fact>
    Public Sub encryptionTakesTheNamedKeyFileOrElseOneInTheProgramFolder()
        Dim appPath As String = newAppFolder()
        Dim namedKey As String = Path.Combine(appPath, "named.pvk")
        writeFile(appPath, "VoiceWave.ini", "[VoiceWave]", "encryptKeyOn=1", "encryptKeyFile=" & namedKey)
        ' The named file does not exist yet and no key file has been written, so the setting reads
        ' back empty.
        Assert.Equal("", IniFileTests.loadIni(appPath).encryptKeyFile)
        writeFile(appPath, "found.pvk", "key")
        ' A key file in the program folder is taken when the named one is missing.
        Assert.Equal(Path.Combine(appPath, "found.pvk"), IniFileTests.loadIni(appPath).encryptKeyFile)
        writeFile(appPath, "named.pvk", "key")
        ' Once the named file exists, it wins over the one found in the folder.
        Assert.Equal(namedKey, IniFileTests.loadIni(appPath).encryptKeyFile)
    End Sub

    <Fact>
    Public Sub patientLinesSplitAtTheFirstSemicolonAndBlankLinesAreSkipped()
        Dim appPath As String = newAppFolder()
        writeFile(appPath, "patient.ini", "ID;Name;more", "", "Lone")
        ' The IniFile is opened on patient.ini itself, with the program folder as second argument.
        Dim columns As ArrayList = New IniFile(appPath & "\patient.ini", appPath).getAllColumns()
        ' Three lines give two entries, because the empty line is skipped.
        Assert.Equal(2, columns.Count)
        Dim first As ColumnList = columns(0)
        Dim second As ColumnList = columns(1)
        Assert.Equal("ID", first.getColumn1)
        ' Only the first semicolon splits, so "Name;more" stays whole in the second column.
        Assert.Equal("Name;more", first.getColumn2)
        Assert.Equal("Lone", second.getColumn1)
        ' A line without a semicolon fills only the first column.
        Assert.Equal("", second.getColumn2)
    End Sub

End Class
