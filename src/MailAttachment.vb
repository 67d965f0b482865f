' Holds an attachment's file path and text encoding; both constructors confirm that the file opens
' for reading and throw ArgumentException if it does not.
Imports System.Text

Public Class MailAttachment
	Public Sub New(ByVal filename As String)
		filenameValue = filename
		' With no encoding given, the platform's default encoding is used.
		encodingValue = System.Text.Encoding.Default
		CheckFile(filename)
	End Sub

	Public Sub New(ByVal filename As String, ByVal encoding As System.Text.Encoding)
		filenameValue = filename
		encodingValue = encoding
		CheckFile(filename)
	End Sub

    Private encodingValue As Encoding
    Public Property encoding() As Encoding
        Get
            Return encodingValue
        End Get
        Set(ByVal Value As Encoding)
            encodingValue = Value
        End Set
    End Property
    Private filenameValue As String
    Public Property filename() As String
        Get
            Return filenameValue
        End Get
        Set(ByVal Value As String)
            filenameValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Any failure to open the file, such as a missing path, becomes an ArgumentException naming
    ''' the path; the property setters skip this check.
    ''' </summary>
    Private Sub CheckFile(ByVal filename As String)
        Try
            Dim r As New IO.StreamReader(filename)
            r.Close()
        Catch ex As Exception
            Throw New ArgumentException("Bad attachment", filename)
        End Try
    End Sub
End Class
