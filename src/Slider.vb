Public Class Slider
  Public min As Long
  Public max As Long
  Public value As Long
  Public sliderWidth As Integer 'the width from end to end of the slider trackbar
  Public sliderLeft As Integer 'the location in pixels of the left pts of the slider
  Public enabled As Boolean = False
  Public lockToMax As Boolean = False
  Private imgThumb As System.Windows.Forms.PictureBox
  Private lblSlider As System.Windows.Forms.Control
  Private sliderPixelsPerUnit As Decimal
  Private fTrackWidth As Long
  Private fThumbHeight As Long
  Private fThumbColor As Long
  Private fThumbImage As Long

  Public Sub New(ByVal aSliderWidth As Integer, ByVal aSliderLeft As Integer, ByVal anImgThumb As System.Windows.Forms.PictureBox, ByVal aLabel As System.Windows.Forms.Control)

    'default min value.  this value must be set after max value is set
    min = 0
    sliderWidth = aSliderWidth
    sliderLeft = aSliderLeft

    imgThumb = anImgThumb
    lblSlider = aLabel


  End Sub 'New

  ''' <summary>
  ''' For example, width 200 and max 400 give 0.5 pixels per unit. A max of zero or less gives 0,
  ''' which stops all thumb moves.
  ''' </summary>
  Public Sub setSliderMax(ByVal newValue As Long)
    max = newValue
    If max > 0 Then
      sliderPixelsPerUnit = (sliderWidth / max)
    Else
      sliderPixelsPerUnit = 0
    End If
  End Sub 'setSliderMax

  'update the slider object and update the slider's visual appearance
  Public Sub setValue(ByVal newValue As Long)
    Dim pos As Long
    ' Negative or unchanged values are ignored. Only the thumb is clamped to the right end, so
    ' value itself may exceed max.
    If newValue >= 0 And (value <> newValue) Then
      ' Value 100 at 0.5 pixels per unit with sliderLeft 10 puts the thumb centre at 60.
      pos = CLng(newValue * sliderPixelsPerUnit) + sliderLeft
      If pos > sliderLeft + sliderWidth Then
        pos = sliderLeft + sliderWidth
      End If
      If (pos >= sliderLeft And pos <= sliderLeft + sliderWidth) Then
        'thumb value has changed, we must change image
        imgThumb.Left = pos - CLng(imgThumb.Width / 2)
      End If
      value = newValue
    End If
  End Sub 'setValue

  'check to see if motion would cause the thumb to move
  Public Function willThumbMove(ByVal X As Integer) As Boolean

    ' Bounds come from the label, both edges included, not from sliderLeft and sliderWidth.
    Return (sliderPixelsPerUnit > 0 And (X >= lblSlider.Left And X <= lblSlider.Left + lblSlider.Width))
  End Function 'willThumbMove



  'move the thumb to the new X location, the movment is ignored
  'depending on where the thumb is activated.  For example, if you
  '"tap" the bar, the thumb jumps to that position, however if
  'you grab the thumb and move it, it ignores motion events that
  'occur outside of the slider area
  Public Function moveThumb(ByVal X As Integer) As Boolean
    Dim newValue As Long
    If (willThumbMove(X)) Then
      ' willThumbMove guarantees a positive rate, so this cannot divide by zero. 50 pixels at 0.5
      ' per unit gives 100.
      newValue = (X - lblSlider.Left) / sliderPixelsPerUnit
      If (newValue > max) Then
        newValue = max
      End If
      setValue(newValue)
      Return True
    Else
      Return False
    End If
  End Function 'moveThumb
End Class
