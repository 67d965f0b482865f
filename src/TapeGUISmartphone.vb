' Adds keypad-style focus navigation to the record, play, rewind and fast-forward buttons by
' giving each a second set of highlighted bitmaps, one for the up state and one for the down
' state. Which button has focus, and whether it is up or down, is shown by which Bitmap object
' sits in its Image property, tested by reference with Is. The overridden display and query
' methods keep that encoding when the base class changes a button's state. The move methods walk a
' fixed ring of buttons. setCurrentskin must run first so the highlight bitmaps exist.
Imports System.Drawing
Imports System.Windows.Forms

Public Class TapeGUISmartphone
    Inherits TapeGUI

    ''' <summary>
    ''' Highlight variants of the normal button images. They are compared by reference against each
    ''' button's Image to tell focus and up/down state apart.
    ''' </summary>
    Protected rewindButtonUpHiliteImage As Bitmap
    Protected rewindButtonDownHiliteImage As Bitmap

    Protected ffButtonUpHiliteImage As Bitmap
    Protected ffButtonDownHiliteImage As Bitmap

    Protected playButtonUpHiliteImage As Bitmap
    Protected playButtonDownHiliteImage As Bitmap

    Protected stopButtonUpHiliteImage As Bitmap
    Protected stopButtonDownHiliteImage As Bitmap

    Protected recordButtonUpHiliteImage As Bitmap
    Protected recordButtonDownHiliteImage As Bitmap

    ''' <summary>
    ''' Skin fetched from the form interface in setCurrentskin; the highlight bitmaps are read from
    ''' it.
    ''' </summary>
    Private currentSmartphoneSkin As SmartphoneSkin
    ''' <summary>
    ''' Button the move methods treat as focused. It is Nothing until highlightRecordButton runs,
    ''' and while it is Nothing neither move method matches a branch, so nothing moves.
    ''' </summary>
    Private highlightedButton As Button

    Public Sub New(ByVal ti As TapeInterface.TapeFormInterface)
        MyBase.New(ti)
    End Sub

    ''' <summary>
    ''' Fires whichever button shows a highlight image, checked in the order record, play, rewind,
    ''' fast-forward; if none does, nothing happens. It reads focus from the images, not from
    ''' highlightedButton.
    ''' </summary>
    Public Sub pressActionButton()

        If (isRecordHilighted()) Then
            pressRecordButton()
        ElseIf (isPlayHilighted()) Then
            pressPlayButton()
        ElseIf (isRewindHilighted()) Then
            pressRewindButton()
        ElseIf (isFFHilighted()) Then
            pressFFButton()
        End If

    End Sub

    ''' <summary>
    ''' Starting point for navigation: gives record the up-highlight image even if it was showing a
    ''' down image, and stores it in highlightedButton so the move methods have a branch to match.
    ''' </summary>
    Public Sub highlightRecordButton()
        recordButton.Image = recordButtonUpHiliteImage
        highlightedButton = recordButton
    End Sub

    ''' <summary>
    ''' Moves focus one step along the ring record → play → rewind → fast-forward → record. Each
    ''' branch restores the old button to its plain image of the same state, then gives the next
    ''' button the highlight image matching its own state. Example: play is focused and pressed, and
    ''' rewind is released. Play gets playButtonDownImage, rewind gets rewindButtonUpHiliteImage,
    ''' and highlightedButton becomes rewindButton.
    ''' </summary>
    Public Sub moveHighlightRight()
        If ((highlightedButton Is recordButton)) Then
            ' The state test runs while the old button still shows a highlight image, which the Up
            ' check accepts, so the pressed or released state carries over.
            If (isRecordUpImageDisplayed()) Then
                recordButton.Image = recordButtonUpImage
            Else
                recordButton.Image = recordButtonDownImage
            End If
            If (isPlayUpImageDisplayed()) Then
                playButton.Image = playButtonUpHiliteImage
            Else
                playButton.Image = playButtonDownHiliteImage
            End If
            highlightedButton = playButton
        ElseIf ((highlightedButton Is playButton)) Then
            If (isPlayUpImageDisplayed()) Then
                playButton.Image = playButtonUpImage
            Else
                playButton.Image = playButtonDownImage
            End If
            If (isRewindUpImageDisplayed()) Then
                rewindButton.Image = rewindButtonUpHiliteImage
            Else
                rewindButton.Image = rewindButtonDownHiliteImage
            End If
            highlightedButton = rewindButton
        ElseIf ((highlightedButton Is rewindButton)) Then
            If (isRewindUpImageDisplayed()) Then
                rewindButton.Image = rewindButtonUpImage
            Else
                rewindButton.Image = rewindButtonDownImage
            End If
            If (isFFUpImageDisplayed()) Then
                ffButton.Image = ffButtonUpHiliteImage
            Else
                ffButton.Image = ffButtonDownHiliteImage
            End If
            highlightedButton = ffButton
        ElseIf ((highlightedButton Is ffButton)) Then
            If (isFFUpImageDisplayed()) Then
                ffButton.Image = ffButtonUpImage
            Else
                ffButton.Image = ffButtonDownImage
            End If
            If (isRecordUpImageDisplayed()) Then
                recordButton.Image = recordButtonUpHiliteImage
            Else
                recordButton.Image = recordButtonDownHiliteImage
            End If
            highlightedButton = recordButton
        End If
    End Sub

    ''' <summary>
    ''' Mirror of moveHighlightRight that steps the ring backwards, record → fast-forward → rewind →
    ''' play → record, with the same restore-then-highlight order.
    ''' </summary>
    Public Sub moveHighlightLeft()
        If ((highlightedButton Is recordButton)) Then
            If (isRecordUpImageDisplayed()) Then
                recordButton.Image = recordButtonUpImage
            Else
                recordButton.Image = recordButtonDownImage
            End If
            If (isFFUpImageDisplayed()) Then
                ffButton.Image = ffButtonUpHiliteImage
            Else
                ffButton.Image = ffButtonDownHiliteImage
            End If
            highlightedButton = ffButton
        ElseIf ((highlightedButton Is playButton)) Then
            If (isPlayUpImageDisplayed()) Then
                playButton.Image = playButtonUpImage
            Else
                playButton.Image = playButtonDownImage
            End If
            If (isRecordUpImageDisplayed()) Then
                recordButton.Image = recordButtonUpHiliteImage
            Else
                recordButton.Image = recordButtonDownHiliteImage
            End If
            highlightedButton = recordButton
        ElseIf ((highlightedButton Is rewindButton)) Then
            If (isRewindUpImageDisplayed()) Then
                rewindButton.Image = rewindButtonUpImage
            Else
                rewindButton.Image = rewindButtonDownImage
            End If
            If (isPlayUpImageDisplayed()) Then
                playButton.Image = playButtonUpHiliteImage
            Else
                playButton.Image = playButtonDownHiliteImage
            End If
            highlightedButton = playButton
        ElseIf ((highlightedButton Is ffButton)) Then
            If (isFFUpImageDisplayed()) Then
                ffButton.Image = ffButtonUpImage
            Else
                ffButton.Image = ffButtonDownImage
            End If
            If (isRewindUpImageDisplayed()) Then
                rewindButton.Image = rewindButtonUpHiliteImage
            Else
                rewindButton.Image = rewindButtonDownHiliteImage
            End If
            highlightedButton = rewindButton
        End If
    End Sub

    ''' <summary>
    ''' After the base version runs, copies the up and down highlight bitmaps for record, play,
    ''' rewind and fast-forward from the skin returned by ti.getSkin.
    ''' </summary>
    Public Overrides Sub setCurrentskin(ByVal ti As TapeInterface.TapeFormInterface)
        MyBase.setCurrentskin(ti)
        currentSmartphoneSkin = ti.getSkin
        recordButtonUpHiliteImage = currentSmartphoneSkin.recordHighlightImage
        playButtonUpHiliteImage = currentSmartphoneSkin.playHighlightImage
        rewindButtonUpHiliteImage = currentSmartphoneSkin.rewindHighlightImage
        ffButtonUpHiliteImage = currentSmartphoneSkin.forwardHighlightImage
        recordButtonDownHiliteImage = currentSmartphoneSkin.recordOnHighlightImage
        playButtonDownHiliteImage = currentSmartphoneSkin.playOnHighlightImage
        rewindButtonDownHiliteImage = currentSmartphoneSkin.rewindOnHighlightImage
        ffButtonDownHiliteImage = currentSmartphoneSkin.forwardOnHighlightImage
    End Sub

    ''' <summary>
    ''' Counts the button as up whether it shows the plain or the highlighted up image, so focus
    ''' does not disturb the base class's state logic. The fast-forward, play and rewind versions
    ''' follow the same pattern.
    ''' </summary>
    Protected Overrides Function isRecordUpImageDisplayed() As Boolean
        Return (recordButton.Image Is recordButtonUpImage) Or (recordButton.Image Is recordButtonUpHiliteImage)
    End Function

    Protected Overrides Function isRecordInsertUpImageDisplayed() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' When the base class shows record as up, the highlight is kept if record has focus, judged
    ''' from its current image. The down version and the other buttons' display methods use the same
    ''' rule.
    ''' </summary>
    Protected Overrides Sub displayRecordUpImage()
        If (isRecordHilighted()) Then
            recordButton.Image = recordButtonUpHiliteImage
        Else
            recordButton.Image = recordButtonUpImage
        End If
    End Sub

    Protected Overrides Sub displayRecordDownImage()
        If (isRecordHilighted()) Then
            recordButton.Image = recordButtonDownHiliteImage
        Else
            recordButton.Image = recordButtonDownImage
        End If
    End Sub

    Protected Overrides Function isFFUpImageDisplayed() As Boolean
        Return (ffButton.Image Is ffButtonUpImage) Or (ffButton.Image Is ffButtonUpHiliteImage)
    End Function

    Protected Overrides Sub displayFFUpImage()
        If (isFFHilighted()) Then
            ffButton.Image = ffButtonUpHiliteImage
        Else
            ffButton.Image = ffButtonUpImage
        End If
    End Sub

    Protected Overrides Sub displayFFDownImage()
        If (isFFHilighted()) Then
            ffButton.Image = ffButtonDownHiliteImage
        Else
            ffButton.Image = ffButtonDownImage
        End If
    End Sub

    Protected Overrides Function isPlayUpImageDisplayed() As Boolean
        Return (playButton.Image Is playButtonUpImage) Or (playButton.Image Is playButtonUpHiliteImage)
    End Function

    Protected Overrides Sub displayPlayUpImage()
        If (isPlayHilighted()) Then
            playButton.Image = playButtonUpHiliteImage
        Else
            playButton.Image = playButtonUpImage
        End If
    End Sub

    Protected Overrides Sub displayPlayDownImage()
        If (isPlayHilighted()) Then
            playButton.Image = playButtonDownHiliteImage
        Else
            playButton.Image = playButtonDownImage
        End If
    End Sub

    Protected Overrides Function isRewindUpImageDisplayed() As Boolean
        Return (rewindButton.Image Is rewindButtonUpImage) Or (rewindButton.Image Is rewindButtonUpHiliteImage)
    End Function

    Protected Overrides Sub displayRewindUpImage()
        If (isRewindHilighted()) Then
            rewindButton.Image = rewindButtonUpHiliteImage
        Else
            rewindButton.Image = rewindButtonUpImage
        End If
    End Sub

    Protected Overrides Sub displayRewindDownImage()
        If (isRewindHilighted()) Then
            rewindButton.Image = rewindButtonDownHiliteImage
        Else
            rewindButton.Image = rewindButtonDownImage
        End If
    End Sub

    ''' <summary>
    ''' True when record shows either highlight bitmap, whether pressed or released.
    ''' </summary>
    Public Function isRecordHilighted() As Boolean
        Return (recordButton.Image Is recordButtonUpHiliteImage) Or (recordButton.Image Is recordButtonDownHiliteImage)
    End Function

    Public Function isPlayHilighted() As Boolean
        Return (playButton.Image Is playButtonUpHiliteImage) Or (playButton.Image Is playButtonDownHiliteImage)
    End Function

    Public Function isRewindHilighted() As Boolean
        Return (rewindButton.Image Is rewindButtonUpHiliteImage) Or (rewindButton.Image Is rewindButtonDownHiliteImage)
    End Function

    Public Function isFFHilighted() As Boolean
        Return (ffButton.Image Is ffButtonUpHiliteImage) Or (ffButton.Image Is ffButtonDownHiliteImage)
    End Function

End Class
