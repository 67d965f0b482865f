''' <summary>
''' Shows a modal message box with an empty title: Show uses the exclamation style and
''' ShowInformation the information style.
''' </summary>
Public Class MsgDisplayer

    Public Shared Sub Show(ByVal aMessage As String)
        MsgBox(aMessage, MsgBoxStyle.Exclamation, "")
    End Sub

    Public Shared Sub ShowInformation(ByVal aMessage As String)
        MsgBox(aMessage, MsgBoxStyle.Information, "")
    End Sub

End Class
