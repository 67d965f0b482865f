Imports System.Text
Imports System.Net
Imports System.IO
Imports OpenNETCF

''' <summary>
''' Registers the product on this device: it sends the user's details to a web service over HTTP GET
''' and records the registration flag and serial number in a registry key, which the query methods
''' read back; the same key also holds the demo-period counters.
''' </summary>
Public Class OpusRegister

    Private serialNumber As String
    Private emailAddress As String
    Private firstName As String
    Private lastName As String
    Private postalCode As String
    Private city As String
    Private country As String
    Private streetAddress As String
    Private OPUS_PRODUCT_NAME As String = "OPUS"
    ''' <summary>
    ''' A server reply that contains this marker is an error; the text after the marker, up to the
    ''' next "&lt;", is handed back to the caller as the message to show.
    ''' </summary>
    Private ERROR_EYECATCHER As String = "<!error>"
    Public Const REGISTRATION_KEY As String = "Software\Apps\Contoso Ltd. OPUS"
    Public Const REGISTRATION_PARAMETER As String = "strx"
    Public Const REGISTRATION_VALUE As String = "onx"
    Public Const SERIALNUMBER_PARAMETER As String = "serial"
    ''' <summary>
    ''' "dd" holds the remaining demo days as a number, and "dld" holds the DateTime ticks of the
    ''' last recorded use as a string.
    ''' </summary>
    Public Const DEMO_DAYS_REMAINING_PARAMETER As String = "dd"
    Public Const DEMO_LAST_DATE_USED_PARAMETER As String = "dld"
    Public Const MAX_DEMO_DAYS As Integer = 14

    ''' <summary>
    ''' Full form used for a registration request; the other two constructors leave the personal
    ''' fields as Nothing.
    ''' </summary>
    Public Sub New(ByVal serial As String, ByVal email As String, ByVal firstName As String, ByVal lastName As String, ByVal city As String, ByVal country As String, ByVal streetAddress As String, ByVal postalCode As String)
        serialNumber = serial
        Me.streetAddress = streetAddress
        Me.city = city
        Me.country = country
        Me.firstName = firstName
        Me.lastName = lastName
        emailAddress = email
        Me.postalCode = postalCode
    End Sub
    Public Sub New(ByVal serial As String)
        serialNumber = serial
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns "" when registration is treated as successful and otherwise a message for the user;
    ''' every field except the fixed product name is passed through urlEncode before it is added to
    ''' the query string.
    ''' </summary>
    Public Function sendRegistrationRequest() As String
        Dim strRequest As New StringBuilder()
        strRequest.Append("http://www.contoso.example/cgi-bin/mobileserialnumber?")
        strRequest.Append("serialNumber=" + urlEncode(serialNumber))
        strRequest.Append("&deviceID=" + urlEncode(DeviceID.GetDeviceID()))
        strRequest.Append("&productName=" + OPUS_PRODUCT_NAME)
        strRequest.Append("&emailAddress=" + urlEncode(emailAddress))
        strRequest.Append("&firstName=" + urlEncode(firstName))
        strRequest.Append("&lastName=" + urlEncode(lastName))
        strRequest.Append("&streetAddress=" + urlEncode(streetAddress))
        strRequest.Append("&city=" + urlEncode(city))
        strRequest.Append("&country=" + urlEncode(country))
        strRequest.Append("&postalCode=" + urlEncode(postalCode))
        Try
            Dim sReq As String = strRequest.ToString

            Dim m_Request As HttpWebRequest = CType(WebRequest.Create(sReq), HttpWebRequest)

            Dim m_Response As WebResponse = m_Request.GetResponse()
            Dim m_ReceiveStream As Stream = m_Response.GetResponseStream()
            Dim enc As Encoding = Encoding.GetEncoding("utf-8")
            Dim m_streamRead As New StreamReader(m_ReceiveStream, enc)

            ' The reply is read in blocks of up to 256 characters and appended until Read returns
            ' 0 at the end of the stream.
            Dim read(256) As [Char]

            ' Size of the array is arbitrary. Read block of characters into
            ' the character array.  Returns number of characters read
            Dim n As Integer = m_streamRead.Read(read, 0, 256)

            Dim strHTML As New StringBuilder()
            Dim str As String = Nothing
            While (n > 0)
                ' Convert from array of Unicode characters to Unicode String
                str = New [String](read, 0, n)

                ' Accumulate each block of text
                strHTML.Append(str)

                ' Read next block of chars into array
                n = m_streamRead.Read(read, 0, 256)
            End While

            m_streamRead.Close()
            m_Response.Close()

            Dim htmlString As String = strHTML.ToString
            ' Example: for the reply "<p><!error>Bad serial</p>" the marker starts at 3, so
            ' errIndex becomes 3 + 8 = 11; the rest, "Bad serial</p>", has "<" at 10, so "Bad
            ' serial" is returned. If no "<" follows the marker, or one follows it immediately,
            ' the whole remainder is returned.
            Dim errIndex As Object = htmlString.IndexOf(ERROR_EYECATCHER)
            If (errIndex >= 0) Then
                errIndex = errIndex + ERROR_EYECATCHER.Length()
                Dim endErrIndex As Integer = htmlString.Substring(errIndex).IndexOf("<")
                If (endErrIndex > 0) Then
                    Return htmlString.Substring(errIndex, endErrIndex)
                Else
                    Return htmlString.Substring(errIndex)
                End If
            Else
                ' A reply without the marker counts as success, so the device is marked as
                ' registered.
                RegisterThisDevice()
                Return ""
            End If
        Catch exArg As WebException
            If exArg.Status = WebExceptionStatus.ConnectFailure Then
                Return "Connect Failure. Could not connect to the www.contoso.example. Be sure that you have a working connection to the Internet."
            ElseIf exArg.Status = WebExceptionStatus.NameResolutionFailure Then
                Return "Website name not found. Could not find www.contoso.example. Be sure that you have a working connection to the Internet."
            Else
                RegisterThisDevice()
                Return ""
            End If
        Catch ex As Exception
            RegisterThisDevice()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Follows the same request, read and reply-parsing steps as sendRegistrationRequest, but
    ''' against the host and port given by the caller, with the phone number sent as useridNew and
    ''' the name as ln; a success here also marks the device as registered.
    ''' </summary>
    Public Function sendPortnexusCreateUserRequest(ByVal hostname As String, ByVal port As String, ByVal phoneNumber As String, ByVal name As String) As String
        Dim strRequest As New StringBuilder()
        strRequest.Append("http://")
        strRequest.Append(hostname)
        strRequest.Append(":" + port)
        strRequest.Append("/spsedictation/CreatePortnexusUserServlet?")
        strRequest.Append("useridNew=" + urlEncode(phoneNumber))
        strRequest.Append("&ln=" + urlEncode(name))
        Try
            Dim sReq As String = strRequest.ToString

            Dim m_Request As HttpWebRequest = CType(WebRequest.Create(sReq), HttpWebRequest)

            Dim m_Response As WebResponse = m_Request.GetResponse()
            Dim m_ReceiveStream As Stream = m_Response.GetResponseStream()
            Dim enc As Encoding = Encoding.GetEncoding("utf-8")
            Dim m_streamRead As New StreamReader(m_ReceiveStream, enc)

            Dim read(256) As [Char]

            ' Size of the array is arbitrary. Read block of characters into
            ' the character array.  Returns number of characters read
            Dim n As Integer = m_streamRead.Read(read, 0, 256)

            Dim strHTML As New StringBuilder()
            Dim str As String = Nothing
            While (n > 0)
                ' Convert from array of Unicode characters to Unicode String
                str = New [String](read, 0, n)

                ' Accumulate each block of text
                strHTML.Append(str)

                ' Read next block of chars into array
                n = m_streamRead.Read(read, 0, 256)
            End While

            m_streamRead.Close()
            m_Response.Close()

            Dim htmlString As String = strHTML.ToString
            Dim errIndex As Object = htmlString.IndexOf(ERROR_EYECATCHER)
            If (errIndex >= 0) Then
                errIndex = errIndex + ERROR_EYECATCHER.Length()
                Dim endErrIndex As Integer = htmlString.Substring(errIndex).IndexOf("<")
                If (endErrIndex > 0) Then
                    Return htmlString.Substring(errIndex, endErrIndex)
                Else
                    Return htmlString.Substring(errIndex)
                End If
            Else
                RegisterThisDevice()
                Return ""
            End If
        Catch exArg As WebException
            If exArg.Status = WebExceptionStatus.ConnectFailure Then
                ' These messages name the host the caller passed in, not the registration site.
                Return "Connect Failure. Could not connect to " + hostname + ". Be sure that you have a working connection to the Internet."
            ElseIf exArg.Status = WebExceptionStatus.NameResolutionFailure Then
                Return "Website name not found. Could not find " + hostname + ". Be sure that you have a working connection to the Internet."
            Else
                RegisterThisDevice()
                Return ""
            End If
        Catch ex As Exception
            RegisterThisDevice()
            Return ""
        End Try
    End Function

    Public Sub RegisterThisDevice()
        ' CreateSubKey opens the key under HKEY_LOCAL_MACHINE, or creates it if it is missing; the
        ' flag and serial number written here are what isDeviceRegistered and GetSerialNumber read
        ' back.
        Dim rkey As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(REGISTRATION_KEY)
        rkey.SetValue(REGISTRATION_PARAMETER, REGISTRATION_VALUE)
        rkey.SetValue(SERIALNUMBER_PARAMETER, serialNumber)

        rkey.Close()
    End Sub

    Public Function isDeviceRegistered() As Boolean
        Dim rkey As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(REGISTRATION_KEY)
        ' The default "" covers a missing value, so a device that has never been registered
        ' returns False.
        Dim registrationValue As String = rkey.GetValue(REGISTRATION_PARAMETER, "")
        rkey.Close()
        Return (registrationValue.Equals(REGISTRATION_VALUE))
    End Function

    ''' <summary>
    ''' The first call stores the current time and MAX_DEMO_DAYS. Each later call subtracts the
    ''' whole days elapsed since the last recorded use and then stores now as the last use. Example:
    ''' 14 days stored and a last use 3 days and 5 hours ago gives TimeSpan.Days = 3, so 11 is
    ''' stored and False is returned.
    ''' </summary>
    Public Function hasDemoPeriodExpired() As Boolean
        Dim rkey As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(REGISTRATION_KEY)
        Dim lastDateUsed As String = rkey.GetValue(DEMO_LAST_DATE_USED_PARAMETER, "")
        If (lastDateUsed.Length() = 0) Then
            lastDateUsed = DateTime.Now().Ticks.ToString()
            rkey.SetValue(DEMO_LAST_DATE_USED_PARAMETER, lastDateUsed)
            rkey.SetValue(DEMO_DAYS_REMAINING_PARAMETER, OpusRegister.MAX_DEMO_DAYS)
        End If
        Dim daysRemaining As Integer
        Try
            ' A stored value that does not convert to an integer becomes 0, which counts as
            ' expired.
            daysRemaining = Convert.ToInt32(rkey.GetValue(DEMO_DAYS_REMAINING_PARAMETER, MAX_DEMO_DAYS))
        Catch ex As Exception
            daysRemaining = 0
        End Try

        ' Once the count is zero or below, neither value is updated again, so the period stays
        ' expired.
        If (daysRemaining > 0) Then
            Dim lastUsedDate As DateTime
            Dim timeSpanSinceLastUsed As TimeSpan
            lastUsedDate = New DateTime(Long.Parse(lastDateUsed))
            timeSpanSinceLastUsed = DateTime.Now.Subtract(lastUsedDate)
            daysRemaining = daysRemaining - timeSpanSinceLastUsed.Days
            rkey.SetValue(DEMO_DAYS_REMAINING_PARAMETER, daysRemaining)
            rkey.SetValue(DEMO_LAST_DATE_USED_PARAMETER, DateTime.Now.Ticks.ToString())
        End If
        rkey.Close()
        ' A count above MAX_DEMO_DAYS also counts as expired. Example: if the clock has moved back
        ' 2 days, Days is -2, so 14 becomes 16 and the method returns True.
        Return ((daysRemaining) <= 0 Or (daysRemaining > OpusRegister.MAX_DEMO_DAYS))
    End Function

    Public Function GetSerialNumber() As String
        Dim rkey As OpenNETCF.Win32.RegistryKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey(REGISTRATION_KEY)
        ' Returns "" if no serial number has been stored yet.
        Dim serial As String = rkey.GetValue(SERIALNUMBER_PARAMETER, "")
        rkey.Close()
        Return serial
    End Function

    ''' <summary>
    ''' ASCII digits and letters are kept, a space becomes "+", and every other character becomes
    ''' "%" followed by its character code in lowercase hex. Example: "a b&amp;" becomes "a+b%26",
    ''' because "&amp;" is code 38, which is 0x26.
    ''' </summary>
    Public Function urlEncode(ByVal inString As String) As String
        Dim reader As New StringReader(inString)
        Dim writer As New StringWriter()
        Dim nextChar As Integer = reader.Read()
        While (nextChar <> -1)
            If ((nextChar >= 48) And (nextChar <= 57)) Or _
                ((nextChar >= 65) And (nextChar <= 90)) Or _
                ((nextChar >= 97) And (nextChar <= 122)) Then
                writer.Write(Chr(nextChar))
            ElseIf nextChar = 32 Then
                writer.Write("+")
            Else
                writer.Write("%{0:x2}", nextChar)
            End If

            nextChar = reader.Read()
        End While
        Return writer.ToString()
    End Function

End Class
