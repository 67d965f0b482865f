''' <summary>
''' Bundles a Tape with an error message, queue wait time and percent done, all starting empty or
''' zero, and labels it by the tape's date, time, work type and length.
''' </summary>
Public Class SendQueueEntry
  Public aTape As Tape
  Public errorMessage As String
  Public queueWaitTime As Integer
  Public percentDone As Integer

  Public Sub New(ByVal t As Tape)
    Me.aTape = t
    errorMessage = ""
    Me.queueWaitTime = 0
    Me.percentDone = 0
  End Sub

  Public Overrides Function ToString() As String
    Return aTape.getCreateDate + " " + aTape.getCreateTime + ", " + aTape.getWorkType + ", " + aTape.tapelengthString
  End Function

  Public Function getPercentDoneString() As String
    ' Example: a percentDone of 45 gives "45%".
    Return percentDone & "%"
  End Function
End Class
