''' <summary>
''' Clamps a requested microphone volume to 0–100 percent, passes it to a native routine in
''' rcdrce.dll, and maps its integer result codes to messages, which are shown only when isSilent is
''' false. canAdjustVolume reports whether the same library's mixer device count is above zero.
''' </summary>
Public Class VolumeAdjuster

    ''' <summary>
    ''' Result codes from SetMicVolume; zero means success and each other value selects one message.
    ''' </summary>
    Private Const OK As Integer = 0
    Private Const NO_MIXER_DEVICES As Integer = 1
    Private Const CANNOT_OPEN_MIXER As Integer = 2
    Private Const NO_MIC_VOLUME_AVAILABLE As Integer = 3
    Private Const CANNOT_GET_MIC_VOLUME_RANGE As Integer = 4
    Private Const CANNOT_SET_MIC_VOLUME As Integer = 5

    Private Declare Function SetMicVolume Lib "rcdrce.dll" (ByVal volumePercent As IntPtr) As IntPtr
    Private Declare Function numMixerDevices Lib "rcdrce.dll" () As IntPtr

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub setMicrophoneVolume(ByVal volumeAsPercent As Long, ByVal isSilent As Boolean)
        Dim errorCode As Integer
        Dim v As Long
        v = volumeAsPercent

        ' Out-of-range input is clamped, not rejected: -5 becomes 0 and 150 becomes 100.
        If (v < 0) Then
            v = 0
        End If

        If (v > 100) Then
            v = 100
        End If

        Dim errorMessage As String
        Try
            errorCode = SetMicVolume(New IntPtr(v)).ToInt32
            If (errorCode <> OK) Then
                If (errorCode = NO_MIXER_DEVICES) Then
                    errorMessage = "This device does not support volume adjustments."
                ElseIf (errorCode = CANNOT_OPEN_MIXER) Then
                    errorMessage = "The audio mixer is not available."
                ElseIf (errorCode = NO_MIC_VOLUME_AVAILABLE) Then
                    errorMessage = "The microphone is not capable of changing the volume."
                ElseIf (errorCode = CANNOT_GET_MIC_VOLUME_RANGE) Then
                    errorMessage = "The microphone has no volume range."
                ElseIf (errorCode = CANNOT_SET_MIC_VOLUME) Then
                    errorMessage = "The volume of the microphone could not be changed."
                End If

                If Not (isSilent) Then
                    MsgDisplayer.Show(errorMessage)
                End If
            End If
        Catch ex As Exception
            ' Exceptions from the native call, such as the library failing to load, end up here.
            If Not (isSilent) Then
                MsgDisplayer.Show("Error setting volume." & ex.Message)
            End If
        End Try
    End Sub

    Public Function canAdjustVolume() As Boolean
        ' No exception is caught here, so a failure in the native call reaches the caller.
        Return numMixerDevices().ToInt32 > 0
    End Function

End Class
