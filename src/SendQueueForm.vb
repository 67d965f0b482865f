''' <summary>
''' The send queue window: the dictations waiting to be sent with their percent and error, the
''' progress of the queue, and Suspend and Continue. A timer keeps it up to date.
''' </summary>
Public Class SendQueueForm
    Inherits Forms.Form

    ''' <summary>
    ''' The queue lives in TapeGUI; this window only reads it and passes on Suspend and Continue.
    ''' </summary>
    Private aTapeGUI As TapeGUI
    Private entryList As New Forms.ListBox
    Private sendStatus As New Label
    Private progBar As New ProgressBar
    Private WithEvents refreshTimer As New Forms.Timer

    ''' <summary>
    ''' Fills the list at once, since the first tick comes only after a second.
    ''' </summary>
    Public Sub New(ByVal atg As TapeGUI)
        aTapeGUI = atg
        Text = "Send queue"
        entryList.SetBounds(4, 4, 232, 150)
        entryList.HorizontalScrollbar = True
        sendStatus.SetBounds(4, 158, 232, 18)
        progBar.SetBounds(4, 178, 232, 16)
        Dim suspendButton As New Forms.Button
        suspendButton.Text = "Suspend"
        suspendButton.SetBounds(4, 200, 80, 22)
        AddHandler suspendButton.Click, AddressOf suspendClick
        Dim continueButton As New Forms.Button
        continueButton.Text = "Continue"
        continueButton.SetBounds(88, 200, 80, 22)
        AddHandler continueButton.Click, AddressOf continueClick
        Controls.AddRange(New Forms.Control() {entryList, sendStatus, progBar, suspendButton, continueButton})
        ClientSize = New Size(240, 226)
        refreshTimer.Interval = 1000
        refreshTimer.Enabled = True
        refreshEntries()
    End Sub

    Private Sub refreshEntries()
        ' The list is rebuilt on every refresh, once a second, so a selected entry does not stay
        ' selected.
        entryList.Items.Clear()
        Dim entries As Array = aTapeGUI.getSendQueueEntries()
        ' Nothing is shown as an empty list, but the status line and progress bar are still
        ' updated.
        If entries IsNot Nothing Then
            ' Each element is cast to SendQueueEntry, so any other type in the array throws.
            For Each entry As SendQueueEntry In entries
                entryList.Items.Add(entry.ToString() + "  " + entry.getPercentDoneString() + "  " + entry.errorMessage)
            Next
        End If
        aTapeGUI.updateSendProgress(sendStatus, progBar)
    End Sub

    Private Sub refreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles refreshTimer.Tick
        refreshEntries()
    End Sub

    Private Sub suspendClick(ByVal sender As Object, ByVal e As EventArgs)
        aTapeGUI.suspendSendQueue()
    End Sub

    Private Sub continueClick(ByVal sender As Object, ByVal e As EventArgs)
        aTapeGUI.continueSendQueue()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As Forms.FormClosedEventArgs)
        ' Stops the refresh so TapeGUI is not queried after the window closes.
        refreshTimer.Enabled = False
        MyBase.OnFormClosed(e)
    End Sub
End Class
