' Provides small helpers: a logger that appends text to a file, a reader of the device identifier
' through a native kernel call, a holder for a pair of column strings, and a wrapper that keeps a
' bitmap in step with a PictureBox. The classes share no state with one another. GetDeviceID fills
' a byte buffer through the native call, grows the buffer when told it is too small, and then
' turns chosen byte ranges into a hex string. It falls back to a fixed string on any other
' reported error.
Imports System
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Data
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing

Imports System.Runtime.InteropServices

Public Class Dumper

    ''' <summary>
    ''' Folder that receives dump.txt, fixed when the object is built.
    ''' </summary>
    Dim dumpPath As String

    Public Sub New(ByVal aPath As String)
        dumpPath = aPath
    End Sub

    Public Sub dump(ByVal aString As String)
        ' The stream opens in append mode, so each call adds to the end of dump.txt and creates
        ' the file if it is absent.
        Dim fs As New FileStream(dumpPath & "\dump.txt", FileMode.Append, FileAccess.Write)
        Dim unicode As New UnicodeEncoding
        Dim tmp() As Byte
        ' UnicodeEncoding gives UTF-16 little-endian bytes with no byte order mark, so "ab"
        ' becomes four bytes.
        tmp = unicode.GetBytes(aString)
        Try
            fs.Write(tmp, 0, unicode.GetByteCount(aString))
        Finally
            fs.Close()
        End Try
    End Sub

End Class

Public Class DeviceID
    Const ERROR_NOT_SUPPORTED As Integer = 50
    Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    ''' <summary>
    ''' Returned whenever the real identifier cannot be read.
    ''' </summary>
    Const HARD_CODED_DEVICE_ID As String = "12345678900987654321"

    'Windows CE 5.0 APIs
    Public Declare Function KernelIoControl Lib "CoreDll.dll" (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf As Byte(), ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Boolean

    'Values used to call KernelIOControl
    Private Shared METHOD_BUFFERED As Integer = 0
    Private Shared FILE_ANY_ACCESS As Integer = 0
    Private Shared FILE_DEVICE_HAL As Integer = &H101
    ''' <summary>
    ''' Works out to &amp;H01010054, from &amp;H101 shifted left 16 bits and OR'd with 21 shifted
    ''' left 2 bits.
    ''' </summary>
    Private Shared IOCTL_HAL_GET_DEVICEID As Integer = ((FILE_DEVICE_HAL * 65536) Or (FILE_ANY_ACCESS * 16384)) Or (21 << 2) Or (METHOD_BUFFERED)

    Public Shared Function GetDeviceID() As String
        Dim fRet As Boolean
        Dim returnCode As Integer
        Dim outputBuffer(19) As Byte
        Dim dwPresetId, dwPlatformOffset, dwPlatformSize, dwUniqueOffset, dwUniqueSize, index As Integer
        Dim sbBuffer As StringBuilder
        Dim dwIndex As Integer

        'Call KernelIoControl with IOCTL_HAL_GET_DEVICEID to the device id
        fRet = False
        dwIndex = 0
        ' The first request asks for 20 bytes, the buffer's size.
        dwPresetId = outputBuffer.Length

        'put dwPresetId (the length of the buffer) into the first four bytes
        'of outputBuffer. 
        BitConverter.GetBytes(dwPresetId).CopyTo(outputBuffer, 0)

        returnCode = 0
        ' The loop repeats only when the native call reports a too-small buffer, and retries with
        ' the larger buffer.
        Do Until fRet
            If KernelIoControl(IOCTL_HAL_GET_DEVICEID, IntPtr.Zero, 0, outputBuffer, dwPresetId, returnCode) Then
                fRet = True
            Else
                Dim errorCode As Integer
                errorCode = Marshal.GetLastWin32Error()
                Select Case errorCode
                    Case ERROR_NOT_SUPPORTED
                        ' IOCTL_HAL_GET_DEVICEID is not supported on this platform
                        Return HARD_CODED_DEVICE_ID
                    Case ERROR_INSUFFICIENT_BUFFER
                        'the buffer was not large enough and dwPresetId now contains
                        'the required size of the output buffer
                        dwPresetId = BitConverter.ToInt32(outputBuffer, 0)
                        ' ReDim with upper bound dwPresetId gives dwPresetId+1 bytes, one more
                        ' than the size that is passed in the next call.
                        ReDim outputBuffer(dwPresetId)
                        'put dwPresetId (the length of the buffer) into the first four bytes
                        'of outputBuffer. 
                        BitConverter.GetBytes(dwPresetId).CopyTo(outputBuffer, 0)
                    Case Else
                        ' KernelIoControl failed for some unknown reason. 
                        Return HARD_CODED_DEVICE_ID
                End Select
            End If

            dwIndex = dwIndex + 1
            ' The counter is checked after every pass, including a successful one, so only the
            ' first five calls can yield a parsed identifier.
            If dwIndex > 5 Then
                'failed to get the device id after 5 attempts.
                Return HARD_CODED_DEVICE_ID
            End If
        Loop

        'Parse the DEVICE_ID structure that is now contained in outputBuffer
        dwPlatformOffset = BitConverter.ToInt32(outputBuffer, 4)
        dwPlatformSize = BitConverter.ToInt32(outputBuffer, 8)
        dwUniqueOffset = BitConverter.ToInt32(outputBuffer, 12)
        dwUniqueSize = BitConverter.ToInt32(outputBuffer, 16)

        'Build a string from the data in the buffer. 
        sbBuffer = New StringBuilder
        ' Each byte becomes two uppercase hex digits, so platform bytes &H0A and &HFF add "0AFF".
        ' The unique bytes are appended right after them.
        For index = dwPlatformOffset To dwPlatformOffset + dwPlatformSize - 1
            sbBuffer.Append(String.Format("{0:X2}", outputBuffer(index)))
        Next

        For index = dwUniqueOffset To dwUniqueOffset + dwUniqueSize - 1
            sbBuffer.Append(String.Format("{0:X2}", outputBuffer(index)))
        Next

        Return (sbBuffer.ToString())
    End Function

End Class

Public Class ColumnList
    Private column1 As String
    Private column2 As String

    Public Sub New(ByVal col1 As String, ByVal col2 As String)
        column1 = col1
        column2 = col2
    End Sub

    Public Function getColumn1() As String
        ' A Nothing column is reported as an empty string, so callers never get Nothing.
        If Not column1 Is Nothing Then
            Return column1
        Else
            Return ""
        End If
    End Function

    Public Function getColumn2() As String
        If Not column2 Is Nothing Then
            Return column2
        Else
            Return ""
        End If
    End Function

End Class

Public Class Button
    Private aPictureBox As PictureBox
    Private pictureImage As Bitmap

    Public Sub New(ByVal pb As PictureBox, ByVal currentImage As Bitmap)
        aPictureBox = pb
        ' Assigning through the property rather than the field makes the picture box show the
        ' first image at once.
        Me.Image = currentImage
    End Sub

    Public Property Image() As Bitmap
        Get
            Return pictureImage
        End Get
        Set(ByVal Value As Bitmap)
            pictureImage = Value
            ' With no picture box, the bitmap is only stored.
            If Not aPictureBox Is Nothing Then
                aPictureBox.Image = Value
            End If
        End Set
    End Property

End Class
