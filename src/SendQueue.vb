Imports System.IO

''' <summary>
''' Uploads queued tapes to a server on a background thread through the native rcdrce.dll calls;
''' failed entries go back on the queue and are retried once they have waited long enough.
''' </summary>
Public Class SendQueue

    Private sendThread As Threading.Thread
    ''' <summary>
    ''' Enqueue, dequeue and snapshot operations lock on this queue's SyncRoot, and so do updates to
    ''' numItemsInQueue and queueEntryInProgress in the send loop.
    ''' </summary>
    Private entryQueue As New Queue()
    Public queueEntryInProgress As SendQueueEntry
    Public stopThread As Boolean = False
    Public isSleeping As Boolean = False
    Private isSuspended As Boolean = False
    Private isSending As Boolean = False
    ''' <summary>
    ''' Counts the queued entries plus the one being sent; it is used only in the status text.
    ''' </summary>
    Private numItemsInQueue As Integer = 0
    Private itemNumberBeingSent As Integer = 0
    Public aTapeGUI As TapeGUI

    ''' <summary>
    ''' The thread polls every WAIT_TIME, and each poll adds WAIT_TIME to a failed entry's wait, so
    ''' a failed entry becomes ready for retry after 60000 / 10000 = 6 polls.
    ''' </summary>
    Private Const WAIT_TIME As Integer = 10000  'milliseconds
    Private Const MAX_WAIT_TIME As Integer = 60000  'milliseconds

    ''' <summary>
    ''' Each transaction call is followed by polling isTransactionDone; getErrorMessage returns a
    ''' pointer to a UTF-16 string, and the code treats an empty string as success.
    ''' </summary>
    Public Declare Function CreateDictationTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String, ByVal filename As String, ByVal workType As String, ByVal Descr As String, ByVal PRIORITY As String, ByVal length As String, ByVal fileSize As String, ByVal patientid As String) As IntPtr
    Public Declare Function LoginTransaction Lib "rcdrce.dll" (ByVal server As String, ByVal portNumber As IntPtr, ByVal userid As String, ByVal password As String) As IntPtr
    Public Declare Function getPercentDone Lib "rcdrce.dll" () As IntPtr
    Public Declare Function getErrorMessage Lib "rcdrce.dll" () As IntPtr
    Public Declare Function isTransactionDone Lib "rcdrce.dll" () As Boolean
    Public Declare Function isAuthorKeyDownloaded Lib "rcdrce.dll" () As IntPtr

    ''' <summary>
    ''' The send thread starts as soon as the queue is constructed and runs until stopQueue sets
    ''' stopThread.
    ''' </summary>
    Public Sub New(ByVal atg As TapeGUI)
        aTapeGUI = atg
        entryQueue = New Queue
        queueEntryInProgress = Nothing
        sendThread = New Threading.Thread(AddressOf sendThreadProc)
        sendThread.Start()
    End Sub

    Private Sub sendThreadProc()
        While Not stopThread
            ' stopThread is checked only after each sleep or after a full drain, so stopping can
            ' take up to WAIT_TIME, or as long as the current drain lasts.
            While Not isAboutToSend()
                isSleeping = True
                Threading.Thread.Sleep(WAIT_TIME)
                If stopThread Then
                    Return
                End If
            End While
            isSleeping = False
            sendTheQueue()
        End While
    End Sub

    Public Function isAboutToSend() As Boolean
        ' VB's And does not short-circuit, so queueHasEntriesToSend runs, and adds to the failed
        ' entries' wait times, even while the queue is suspended.
        Return (Not isSuspended) And queueHasEntriesToSend(WAIT_TIME)
    End Function

    Public Sub add(ByVal aTape As Tape)
        SyncLock entryQueue.SyncRoot
            entryQueue.Enqueue(New SendQueueEntry(aTape))
            numItemsInQueue = numItemsInQueue + 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drains the whole queue in one pass. It logs in before the first tape that can be sent and
    ''' stays logged in after a successful login; if login fails, it tries again for the next entry.
    ''' Failed entries are collected and put back on the queue at the end.
    ''' </summary>
    Public Sub sendTheQueue()
        Dim aTape As Tape
        Dim errMsg As String = ""
        Dim priorErrMsg
        Dim errArray As New ArrayList()
        Dim needToLogin As Boolean = True

        System.Windows.Forms.Application.DoEvents()

        isSending = True
        If aTapeGUI.useConnectionManager Then
            TapeGUI.ConnectionMgrConnect()
        End If
        itemNumberBeingSent = 0
        Try
            While entryQueue.Count > 0
                SyncLock entryQueue.SyncRoot               'get enqueue/dequeue/get/peek lock on queue
                    queueEntryInProgress = entryQueue.Dequeue
                End SyncLock
                itemNumberBeingSent = itemNumberBeingSent + 1
                aTape = queueEntryInProgress.aTape
                ' Reset so that, if this attempt fails, the entry must wait the full MAX_WAIT_TIME
                ' again before it is retried.
                queueEntryInProgress.queueWaitTime = 0
                ' The previous error is kept so that the same error repeated on a retry is written
                ' to the log only once.
                priorErrMsg = queueEntryInProgress.errorMessage
                queueEntryInProgress.errorMessage = ""
                queueEntryInProgress.percentDone = 0
                ' An entry whose file no longer exists, or that aTapeGUI.isCurrentTape reports as
                ' current, is dropped: it is dequeued and never put back.
                If File.Exists(aTape.filename) And Not aTapeGUI.isCurrentTape(aTape) Then
                    errMsg = ""
                    If needToLogin Then
                        'login to sonnet server
                        Dim sonnetServer As String = aTapeGUI.getSonnetServer
                        Dim sonnetPort As New IntPtr(aTapeGUI.getSonnetPort)
                        Dim sonnetUserId As String = aTapeGUI.getSonnetUserid
                        Dim sonnetPassword As String = aTapeGUI.getSonnetPassword
                        LoginTransaction(sonnetServer, sonnetPort, sonnetUserId, sonnetPassword)
                        While Not isTransactionDone()
                            Application.DoEvents()
                            Threading.Thread.Sleep(500)
                        End While
                        errMsg = Runtime.InteropServices.Marshal.PtrToStringUni(getErrorMessage)
                        If errMsg.Length > 0 Then
                            queueEntryInProgress.errorMessage = errMsg
                            errArray.Add(queueEntryInProgress)
                            If priorErrMsg <> errMsg Then
                                addMessageToLog(errMsg)
                            End If
                        Else
                            needToLogin = False
                        End If
                    End If
                    If errMsg.Length = 0 Then
                        'send current tape to Sonnet server
                        CreateDictationTransaction(aTapeGUI.getSonnetServer, New IntPtr(aTapeGUI.getSonnetPort), aTapeGUI.getSonnetUserid, _
                                                    aTapeGUI.getSonnetPassword, aTape.filename, aTape.getWorkType, _
                                                   aTape.getDescription, CType(aTape.getPriority, String), CType(aTape.fileLength, String), _
                                                   CType(aTape.fileSize, String), aTape.getPatientID)
                        ' Polls every 500 ms and stores the native progress value so the GUI can
                        ' show it during the upload.
                        While Not isTransactionDone()
                            Application.DoEvents()
                            Threading.Thread.Sleep(500)
                            queueEntryInProgress.percentDone = getProgressPercent()
                        End While
                        errMsg = sendToSonnetDone(aTape)
                        If errMsg <> "" Then
                            queueEntryInProgress.errorMessage = errMsg
                            errArray.Add(queueEntryInProgress)
                            If priorErrMsg <> errMsg Then
                                addMessageToLog(errMsg)
                            End If
                        Else
                            If File.Exists(aTape.filename) Then
                                File.Delete(aTape.filename)
                            End If
                        End If
                    End If
                End If
                SyncLock entryQueue.SyncRoot
                    ' The entry in progress is cleared under the lock, so getSendQueueEntries
                    ' never lists an entry that has already finished.
                    queueEntryInProgress = Nothing
                    numItemsInQueue = numItemsInQueue - 1
                End SyncLock
            End While
        Catch ex As Exception
            SyncLock entryQueue.SyncRoot
                If queueEntryInProgress IsNot Nothing Then
                    If Not errArray.Contains(queueEntryInProgress) Then
                        queueEntryInProgress.errorMessage = ex.Message
                        errArray.Add(queueEntryInProgress)
                    End If
                    queueEntryInProgress = Nothing
                    numItemsInQueue = numItemsInQueue - 1
                End If
            End SyncLock
        End Try
        If (aTapeGUI.useConnectionManager) Then
            TapeGUI.ConnectionMgrDisconnect()
        End If
        isSending = False
        ' Failed entries go to the tail of the queue, keeping their error messages, so
        ' queueHasEntriesToSend holds them back until their wait time has built up.
        If errArray.Count > 0 Then
            Dim aQueueEntry As SendQueueEntry
            For Each aQueueEntry In errArray
                SyncLock entryQueue.SyncRoot
                    entryQueue.Enqueue(aQueueEntry)
                    numItemsInQueue = numItemsInQueue + 1
                End SyncLock
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a snapshot taken under the lock: the entry in progress first, then the queued
    ''' entries in order, or Nothing when both are empty. Example: one entry in progress and two
    ''' queued gives arraySize = 2 - 1 + 1 = 2, so a three-element array.
    ''' </summary>
    Public Function getSendQueueEntries() As Array
        Dim sendQueueEntries() As SendQueueEntry
        Dim arraySize As Integer
        SyncLock entryQueue.SyncRoot   'get lock on queue
            If entryQueue.Count > 0 Or (Not queueEntryInProgress Is Nothing) Then
                arraySize = entryQueue.Count - 1
                If queueEntryInProgress Is Nothing = False Then
                    arraySize = arraySize + 1
                End If
                ReDim sendQueueEntries(arraySize)
                If (queueEntryInProgress IsNot Nothing) Then
                    sendQueueEntries(0) = queueEntryInProgress
                    If entryQueue.Count > 0 Then
                        entryQueue.CopyTo(sendQueueEntries, 1)
                    End If
                Else
                    If entryQueue.Count > 0 Then
                        entryQueue.CopyTo(sendQueueEntries, 0)
                    End If
                End If
                Return sendQueueEntries
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    Public Function getProgressPercent() As Integer
        Return getPercentDone().ToInt32
    End Function

    ''' <summary>
    ''' On success, meaning an empty error string, the tape's file is deleted here.
    ''' </summary>
    Public Function sendToSonnetDone(ByVal aTape As Tape) As String
        Dim errMsg As String = Runtime.InteropServices.Marshal.PtrToStringUni(getErrorMessage)
        If errMsg = "" Then
            If aTape.filename <> "" Then
                File.Delete(aTape.filename)
            End If
        End If
        Return errMsg
    End Function

    ''' <summary>
    ''' Returns True as soon as it finds any entry without an error, or a failed entry whose
    ''' accumulated wait has reached MAX_WAIT_TIME. Failed entries after the first error-free entry
    ''' are not aged on that call.
    ''' </summary>
    Private Function queueHasEntriesToSend(ByVal waitTime As Integer) As Boolean
        Dim queueSize As Integer
        Dim queuedEntries As Array
        SyncLock entryQueue.SyncRoot
            queueSize = entryQueue.Count
        End SyncLock
        If queueSize <> 0 Then
            SyncLock entryQueue.SyncRoot
                queuedEntries = entryQueue.ToArray
            End SyncLock
            Dim entry As SendQueueEntry
            For Each entry In queuedEntries
                If entry.errorMessage = "" Then
                    Return True
                End If
                entry.queueWaitTime = entry.queueWaitTime + waitTime
                If entry.queueWaitTime >= MAX_WAIT_TIME Then
                    Return True
                End If
            Next
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only sets the flag; the thread exits at its next check and does not stop a drain that is
    ''' already running.
    ''' </summary>
    Public Sub stopQueue()
        If Me.sendThread IsNot Nothing Then
            stopThread = True
        End If
    End Sub

    Public Function SyncRoot() As Object
        Return entryQueue.SyncRoot
    End Function

    Public Function isFileBeingSent(ByVal aFilename As String) As Boolean
        If queueEntryInProgress Is Nothing Then
            Return False
        Else
            Return queueEntryInProgress.aTape.filename.Equals(aFilename)
        End If
    End Function

    Public Function containsFile(ByVal aFilename As String)
        Dim aQueueEntryArray() As SendQueueEntry = getSendQueueEntries()
        Dim i As Integer
        Dim returnValue = False
        If aQueueEntryArray IsNot Nothing Then
            For i = 0 To aQueueEntryArray.Length - 1
                If aQueueEntryArray(i).aTape.filename.Equals(aFilename) Then
                    returnValue = True
                End If
            Next
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Suspending only blocks the start of a new drain, because isSuspended is checked only in
    ''' isAboutToSend; a drain already running carries on.
    ''' </summary>
    Public Sub suspend()
        itemNumberBeingSent = 0
        isSuspended = True
    End Sub

    Public Sub [continue]()
        itemNumberBeingSent = 0
        isSuspended = False
    End Sub

    Public Function getSendStatusText() As String
        ' Both numbers come from counters that the send loop updates as it goes;
        ' itemNumberBeingSent is reset to 0 at the start of each drain.
        Return "Sending Dictation " + CType(itemNumberBeingSent, String) + " of " + CType(numItemsInQueue, String)
    End Function

    Public Function isQueueSending() As Boolean
        Return (isSending)
    End Function

    Private Sub addMessageToLog(ByVal aMessage As String)
        ' Each message is appended to messages.txt in the application path as raw UTF-16 bytes,
        ' with nothing added between messages.
        Dim messageLog As String = aTapeGUI.getAppPath + "\messages.txt"
        Dim fs As New FileStream(messageLog, FileMode.Append, FileAccess.Write)
        ' Create an Encoding object
        Dim UniEncoding As New Text.UnicodeEncoding()
        ' Write text to the file
        fs.Write(UniEncoding.GetBytes(aMessage), 0, UniEncoding.GetByteCount(aMessage))
        ' Close the stream
        fs.Close()
    End Sub
End Class
