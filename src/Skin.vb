Imports System.IO

''' <summary>
''' Holds the layout and bitmaps for one skin, read from a .cfg file with one value per line.
''' </summary>
Public Class Skin
  Public currentSkinPath As String
  Public currentSkinName As String
  Public fullSkinFilename As String

  'background tape frames
  'right now there is only one tape bitmap, but there could be different levels of tape fullness
  Public tapeImageIndex As Integer
  Public backgroundColor As Integer
  Public textColor As Long
  Public noTapeImage As Bitmap
  Public numTapeImages As Integer
  Public tapeImages(25) As Bitmap
  Public tapeX As Integer
  Public tapeY As Integer
  Public tapeWidth As Integer
  Public tapeHeight As Integer

  'play,ffRewind,play,record,insert
  Public rewindButtonUpImage As Bitmap
  Public rewindButtonDownImage As Bitmap
  Public ffButtonUpImage As Bitmap
  Public ffButtonDownImage As Bitmap
  Public playButtonUpImage As Bitmap
  Public playButtonDownImage As Bitmap
  Public recordInsertButtonUpImage As Bitmap
  Public recordInsertButtonDownImage As Bitmap
  Public recordButtonUpImage As Bitmap
  Public recordButtonDownImage As Bitmap

  Public rewindButtonX As Integer
  Public rewindButtonY As Integer
  Public rewindButtonWidth As Integer
  Public rewindButtonHeight As Integer

  Public playButtonX As Integer
  Public playButtonY As Integer
  Public playButtonWidth As Integer
  Public playButtonHeight As Integer

  Public ffButtonX As Integer
  Public ffButtonY As Integer
  Public ffButtonWidth As Integer
  Public ffButtonHeight As Integer

  Public recordInsertButtonX As Integer
  Public recordInsertButtonY As Integer
  Public recordInsertButtonWidth As Integer
  Public recordInsertButtonHeight As Integer

  Public recordButtonX As Integer
  Public recordButtonY As Integer
  Public recordButtonWidth As Integer
  Public recordButtonHeight As Integer

  'volume control
  Public numVolumeImages As Integer
  Public volumeImages(10) As Bitmap
  Public volumeImageX As Integer
  Public volumeImageY As Integer
  Public volumeImageWidth As Integer
  Public volumeImageHeight As Integer

  'back ground for slider trackbar
  Public sliderBackgroundColor As Integer
  Public sliderButtonImage As Bitmap
  Public sliderButtonTapImage As Bitmap
  Public sliderButtonWidth As Integer
  Public sliderButtonHeight As Integer

  'time window label on tape skin
  Public lblSliderX As Integer
  Public lblSliderY As Integer

  Public pbNewX As Integer
  Public pbNewY As Integer

  Public pbCloseX As Integer
  Public pbCloseY As Integer

  Public pbEmailX As Integer
  Public pbEmailY As Integer

  Public labelStatusX As Integer
  Public labelStatusY As Integer

  Public FrameFileInfoTop As Integer
  Public FrameFileInfoLeft As Integer
  Public insertAudioTop As Integer
  Public insertAudioLeft As Integer

  'size of bmp to take up the entire screen
  Public bitmapWidth As Long
  Public bitmapHeight As Long

  ''' <summary>
  ''' Config colours keep red in the low byte: 255 is red and &amp;HFF0000 is blue. The result is
  ''' opaque, so 255 becomes &amp;HFFFF0000 after ToArgb.
  ''' </summary>
  Private Function UnRGB(ByVal colorValue As Integer) As Color
    Dim red As Integer
    Dim green As Integer
    Dim blue As Integer
    red = colorValue And &HFF
    green = (colorValue And &HFF00) >> 8
    blue = (colorValue And &HFF0000) >> 16
    Return Color.FromArgb(red, green, blue)
  End Function

  'read in skin configuration information
  'all path to images are relative to a "baseskin" dir
  Public Sub loadSkinConfiguration(ByVal appPath As String, ByVal skinName As String)
    ' Values are read strictly in file order, so any added field must sit at the same place in
    ' every skin file. For skin "Blue" the file is appPath\Skins\Blue\Blue.cfg, and image names
    ' are relative to that folder.
    Dim file As System.IO.StreamReader
    Dim path As String
    Dim i As Integer

    currentSkinName = skinName
    currentSkinPath = System.IO.Path.Combine(appPath, "Skins", currentSkinName) & System.IO.Path.DirectorySeparatorChar

    Try
      Me.fullSkinFilename = Me.currentSkinPath & currentSkinName & ".cfg"
      ' Each numeric line is converted implicitly, and a non-numeric value throws into the outer
      ' handler.
      file = New StreamReader(fullSkinFilename)

      '// read in the tape images
      backgroundColor = file.ReadLine
      backgroundColor = UnRGB(backgroundColor).ToArgb
      textColor = CInt(file.ReadLine)
      textColor = UnRGB(textColor).ToArgb

      noTapeImage = New Bitmap(currentSkinPath & file.ReadLine)
      ' tapeImages holds indices 0 to 25, so a count above 26 throws. A count of 0 reads no image
      ' lines.
      numTapeImages = file.ReadLine

      For i = 0 To numTapeImages - 1
        path = currentSkinPath & file.ReadLine
        tapeImages(i) = New Bitmap(path)
      Next i

      tapeX = file.ReadLine
      tapeY = file.ReadLine
      tapeWidth = file.ReadLine
      tapeHeight = file.ReadLine
      '// read in buttons
      '// 	rewind,play,ff,record

      path = currentSkinPath & file.ReadLine
      rewindButtonUpImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      rewindButtonDownImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      ffButtonUpImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      ffButtonDownImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      playButtonUpImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      playButtonDownImage = New Bitmap(path)

      ' Both insert image lines are read before either image loads, so a failed insert image is
      ' swallowed and reading carries on with the record image lines. The insert images may stay
      ' Nothing.
      Try
        path = currentSkinPath & file.ReadLine
        Dim insertDownPath As String = currentSkinPath & file.ReadLine
        recordInsertButtonUpImage = New Bitmap(path)
        recordInsertButtonDownImage = New Bitmap(insertDownPath)
      Catch e As Exception
        'this file format has no insert button images
      End Try

      path = currentSkinPath & file.ReadLine
      recordButtonUpImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      recordButtonDownImage = New Bitmap(path)
      rewindButtonX = file.ReadLine
      rewindButtonY = file.ReadLine
      rewindButtonWidth = file.ReadLine
      rewindButtonHeight = file.ReadLine

      playButtonX = file.ReadLine
      playButtonY = file.ReadLine
      playButtonWidth = file.ReadLine
      playButtonHeight = file.ReadLine

      ffButtonX = file.ReadLine
      ffButtonY = file.ReadLine
      ffButtonWidth = file.ReadLine
      ffButtonHeight = file.ReadLine
      ' Insert button coordinates are read whether or not its images loaded.
      recordInsertButtonX = file.ReadLine
      recordInsertButtonY = file.ReadLine
      recordInsertButtonWidth = file.ReadLine
      recordInsertButtonHeight = file.ReadLine
      recordButtonX = file.ReadLine
      recordButtonY = file.ReadLine
      recordButtonWidth = file.ReadLine
      recordButtonHeight = file.ReadLine


      '  //add volume stuff
      '// read in the volume images
      numVolumeImages = file.ReadLine

      ' volumeImages holds indices 0 to 10, so at most 11 images fit.
      For i = 0 To numVolumeImages - 1
        path = currentSkinPath & file.ReadLine
        volumeImages(i) = New Bitmap(path)
      Next i

      volumeImageX = file.ReadLine
      volumeImageY = file.ReadLine
      volumeImageWidth = file.ReadLine
      volumeImageHeight = file.ReadLine

      sliderBackgroundColor = file.ReadLine
      sliderBackgroundColor = UnRGB(sliderBackgroundColor).ToArgb

      path = currentSkinPath & file.ReadLine
      sliderButtonImage = New Bitmap(path)
      path = currentSkinPath & file.ReadLine
      sliderButtonTapImage = New Bitmap(path)
      sliderButtonWidth = file.ReadLine
      sliderButtonHeight = file.ReadLine

      pbNewX = file.ReadLine
      pbNewY = file.ReadLine
      pbCloseX = file.ReadLine
      pbCloseY = file.ReadLine
      pbEmailX = file.ReadLine
      pbEmailY = file.ReadLine

      'screen time label
      lblSliderX = file.ReadLine
      lblSliderY = file.ReadLine

      labelStatusX = file.ReadLine
      labelStatusY = file.ReadLine

      ' These defaults are kept when the file ends before these lines or reading throws an
      ' IOException. A non-numeric line still goes to the outer handler.
      FrameFileInfoTop = 179
      FrameFileInfoLeft = 7
      Try
        If file.Peek() >= 0 Then FrameFileInfoTop = file.ReadLine
        If file.Peek() >= 0 Then FrameFileInfoLeft = file.ReadLine
      Catch e As System.IO.IOException
      End Try

      'read in rest of config file for the RC3000 and smartphone
      readCustomConfiguration(file)

      ' Subclasses read their extra lines from this same reader before it is closed here.
      file.Close()
    Catch ex As Exception
      If Not file Is Nothing Then file.Close()
      ' Every failure, a missing .cfg included, surfaces as a plain Exception whose message ends
      ' with the last image path built. The original exception type is not kept.
      Throw New Exception(ex.Message & " file " & path)
    End Try

  End Sub

  'read in any skin settings that differ between
  'Smartphone and the RC3000
  Protected Overridable Sub readCustomConfiguration(ByVal aStreamReader As StreamReader)

  End Sub
End Class
