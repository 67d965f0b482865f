' Extends the base skin loader with eight button highlight bitmaps, read from the lines that come
' after all the base configuration fields.
Imports System.IO

Public Class SmartphoneSkin
  Inherits Skin
  'copy Pocket PC skin, add extra bmps for hightlight
  'button rollovers

  Public recordHighlightImage As Bitmap
  Public playHighlightImage As Bitmap
  Public rewindHighlightImage As Bitmap
  Public forwardHighlightImage As Bitmap

  Public recordOnHighlightImage As Bitmap
  Public playOnHighlightImage As Bitmap
  Public rewindOnHighlightImage As Bitmap
  Public forwardOnHighlightImage As Bitmap

  ''' <summary>
  ''' Called by the base loader once its own fields are read, so these eight lines must come last
  ''' and in this order: the record, play, rewind and fast-forward highlights, then the same four
  ''' "on" highlights. Each path is relative to currentSkinPath. A missing line or an unreadable
  ''' image throws, and the base loader's handler rethrows the error with a path added.
  ''' </summary>
  Protected Overrides Sub readCustomConfiguration(ByVal aStreamReader As StreamReader)
    recordHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'record
    playHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'play
    rewindHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'rewind
    forwardHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'fast forward

    recordOnHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'record
    playOnHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'play
    rewindOnHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'rewind
    forwardOnHighlightImage = New Bitmap(currentSkinPath & aStreamReader.ReadLine) 'fast forward
  End Sub
End Class
