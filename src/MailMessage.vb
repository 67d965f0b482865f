Imports System.Collections
Imports System.Text

Public Class MailMessage

    ''' <summary>
    ''' Each property is a plain get/set over its own backing field with no checks, so any value,
    ''' including Nothing, is stored exactly as given.
    ''' </summary>
    Private recipientValue As String
    Private fromValue As String
    Private bodyValue As String
    Private subjectValue As String
    Private ccValue As String
    Private bccValue As String
    ''' <summary>
    ''' Stays Nothing until a caller sets it; no default encoding is chosen here.
    ''' </summary>
    Private bodyEncodingValue As Encoding
    ''' <summary>
    ''' Starts as an empty ArrayList, so callers can add attachments straight away without creating
    ''' a list; the setter may replace it with any IList, including Nothing.
    ''' </summary>
    Private attachmentsValue As IList = New ArrayList()

    Public Property recipient() As String
        Set(ByVal value As String)
            recipientValue = value
        End Set
        Get
            Return recipientValue
        End Get
    End Property

    Public Property from() As String
        Set(ByVal value As String)
            fromValue = value
        End Set
        Get
            Return fromValue
        End Get
    End Property

    Public Property body() As String
        Set(ByVal value As String)
            bodyValue = value
        End Set
        Get
            Return bodyValue
        End Get
    End Property

    Public Property subject() As String
        Set(ByVal value As String)
            subjectValue = value
        End Set
        Get
            Return subjectValue
        End Get
    End Property

    Public Property cc() As String
        Set(ByVal value As String)
            ccValue = value
        End Set
        Get
            Return ccValue
        End Get
    End Property

    Public Property bcc() As String
        Set(ByVal value As String)
            bccValue = value
        End Set
        Get
            Return bccValue
        End Get
    End Property

    Public Property bodyEncoding() As Encoding
        Set(ByVal value As Encoding)
            bodyEncodingValue = value
        End Set
        Get
            Return bodyEncodingValue
        End Get
    End Property

    Public Property attachments() As IList
        Set(ByVal value As IList)
            attachmentsValue = value
        End Set
        Get
            ' Returns the stored list itself, so adding to or removing from the returned list
            ' changes this message's attachments directly.
            Return attachmentsValue
        End Get
    End Property

End Class
