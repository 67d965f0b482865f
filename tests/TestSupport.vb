<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh program folder with the skins, the recorder opened the way
''' Sub Main opens it, a message pump, and a closer for the modal message boxes the code shows.
''' </summary>
Public Module TestSupport

    Public ReadOnly buildPath As String = Path.GetDirectoryName(GetType(TestSupport).Assembly.Location)

    ''' <summary>
    ''' A program folder as on a first start: the registry names no audio folder yet.
    ''' </summary>
    Public Function newAppFolder() As String
        IniFileTests.unregisterAudioDir()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "recorder" & Guid.NewGuid().ToString("N"))
        For Each aFile As String In Directory.GetFiles(Path.Combine(buildPath, "Skins"), "*", SearchOption.AllDirectories)
            Dim target As String = folder & aFile.Substring(buildPath.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(aFile, target)
        Next
        Directory.CreateDirectory(Path.Combine(folder, "audio"))
        Return folder
    End Function

    Public Function openRecorder(ByVal appPath As String, Optional ByVal isSmartphone As Boolean = False) As RecorderForm
        Dim aForm As RecorderForm = RecorderForm.openRecorder(appPath, isSmartphone)
        Assert.NotNull(aForm)
        aForm.Show()
        pump(100)
        Return aForm
    End Function

    ''' <summary>
    ''' The TapeGUI that the form created for itself.
    ''' </summary>
    Public Function tapeGUIOf(ByVal aForm As RecorderForm) As TapeGUI
        Return GetType(RecorderForm).GetField("aTapeGUI", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(aForm)
    End Function

    ''' <summary>
    ''' Calls a control's protected event method, as a click or a key press does.
    ''' </summary>
    Public Sub raise(ByVal aControl As Forms.Control, ByVal methodName As String, ByVal e As EventArgs)
        aControl.GetType().GetMethod(methodName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(aControl, New Object() {e})
    End Sub

    Public Sub click(ByVal aControl As Forms.Control)
        raise(aControl, "OnClick", EventArgs.Empty)
    End Sub

    Public Function commandButton(ByVal aForm As RecorderForm, ByVal caption As String) As Forms.Button
        For Each aControl As Forms.Control In aForm.Controls
            If TypeOf aControl Is Forms.Button AndAlso aControl.Text = caption Then
                Return aControl
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Records a new dictation from the window for about the given time and stops it.
    ''' </summary>
    Public Sub recordNew(ByVal aForm As RecorderForm, ByVal milliseconds As Integer)
        commandButton(aForm, "New").PerformClick()
        click(aForm.getRecordPictureBox)
        Assert.StartsWith("Recording", aForm.getStatusLabel.Text)
        pump(milliseconds)
        click(aForm.getRecordPictureBox)
        Assert.StartsWith("Stopped", aForm.getStatusLabel.Text)
    End Sub

    Public Sub pump(ByVal milliseconds As Integer)
        Dim endTime As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While DateTime.Now < endTime
    End Sub

    ''' <summary>
    ''' While it lives, closes every modal window (the message boxes) and counts them.
    ''' </summary>
    Public Class DialogCloser
        Implements IDisposable
        Private WithEvents closeTimer As New Forms.Timer
        Public closed As Integer

        Public Sub New()
            closeTimer.Interval = 100
            closeTimer.Enabled = True
        End Sub

        Private Sub closeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles closeTimer.Tick
            For Each aForm As Forms.Form In New ArrayList(Forms.Application.OpenForms)
                If aForm.Modal Then
                    closed = closed + 1
                    aForm.Close()
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            closeTimer.Dispose()
        End Sub
    End Class

End Module
