' Declares the contract a form implements to expose its picture boxes, labels, combo boxes, text
' boxes, window handle, paths and settings objects. Other code can then read or change that form's
' controls through the interface without depending on the form's own type.
Imports system
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Public Module TapeInterface
    ''' <summary>
    ''' The interface is nested in a public module, and each method hands back the implementing
    ''' form's own object rather than a copy.
    ''' </summary>
    Public Interface TapeFormInterface
        Function getImageRecLevel() As PictureBox
        Function getStatusLabel() As Label
        Function getImageTape() As PictureBox
        ''' <summary>
        ''' Returned as IntPtr so callers can pass the form's window handle to native calls.
        ''' </summary>
        Function getHwnd() As IntPtr
        Function getRecordPictureBox() As PictureBox
        Function getPlayPictureBox() As PictureBox
        Function getStopPictureBox() As PictureBox
        Function getRewindPictureBox() As PictureBox
        Function getFFPictureBox() As PictureBox
        ''' <summary>
        ''' Typed as Control rather than Label, so the implementer may return any control.
        ''' </summary>
        Function getSliderLabel() As Control
        Function getThumbPictureBox() As PictureBox
        Function getComboChargeCode() As ComboBox
        Function getComboPriority() As ComboBox
        Function getComboWorkType() As ComboBox
        Function getComboPatientID() As ComboBox
        Function getComboPatientName() As ComboBox
        Function getTextDescription() As TextBox
        Function getTextFilename() As TextBox
        Function getLabelFilename() As Label
        Function getSkin() As Skin
        Function getAudioPath() As String
        Function getAppPath() As String
        Function getIniFile() As IniFile
        Function getTextBoxDescription() As TextBox
        Function getTextBoxPatientID() As TextBox
    End Interface

End Module
