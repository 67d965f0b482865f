Imports System.Text

Public Class PhoneNumber
    ''' <summary>
    ''' Searches the TAPI line devices for the first one whose provider is the cellular TAPI
    ''' provider, reads that line's address from its address capabilities, and returns only the
    ''' digits; it returns "" when no such device is found.
    ''' </summary>
    Public Function getPhoneNumber() As String
        Dim tapiObj As New OpenNETCF.Tapi.Tapi
        tapiObj.Initialize()
        Dim i As Integer = 0
        Dim lineAddress As String = ""
        For i = 0 To tapiObj.NumDevices - 1
            ' The capabilities buffer starts at 1024 bytes; if lineGetDevCaps reports
            ' LINEERR_STRUCTURETOOSMALL, the buffer is reallocated to dwNeededSize and the call is
            ' made again.
            Dim dc As OpenNETCF.Tapi.LINEDEVCAPS = New OpenNETCF.Tapi.LINEDEVCAPS(1024)
            dc.Store()
            Dim dwVersion As Integer = tapiObj.NegotiateVersion(i)
            Dim resultC As Integer = OpenNETCF.Tapi.NativeTapi.lineGetDevCaps(tapiObj.hLineApp, i, dwVersion, 0, dc.Data)
            If resultC >= 0 Or resultC = OpenNETCF.Tapi.NativeTapi.LINEERR_STRUCTURETOOSMALL Then
                If resultC = OpenNETCF.Tapi.NativeTapi.LINEERR_STRUCTURETOOSMALL Then
                    dc.Data = New Byte(dc.dwNeededSize) {}
                    resultC = OpenNETCF.Tapi.NativeTapi.lineGetDevCaps(tapiObj.hLineApp, i, dwVersion, 0, dc.Data)
                End If
                dc.Load()
                If (dc Is Nothing = False) And (dc.ProviderName = "Cellular TAPI Service Provider") Then
                    Dim ac As OpenNETCF.Tapi.LINEADDRESSCAPS = New OpenNETCF.Tapi.LINEADDRESSCAPS(1024)
                    ac.Store()
                    OpenNETCF.Tapi.NativeTapi.lineGetAddressCaps(tapiObj.hLineApp, i, 0, dwVersion, 0, ac.Data)
                    ac.Load()
                    ' The address is decoded as UTF-16 from the offset and byte length that the
                    ' capabilities structure reports inside its buffer.
                    lineAddress = System.Text.Encoding.Unicode.GetString(ac.Data, ac.dwAddressOffset, ac.dwAddressSize)
                    Exit For
                End If
            End If
        Next
        tapiObj.Shutdown()
        Dim phoneDigits As String = ""
        ' Keeps only the digit characters, so for example "+1 (555) 0100" becomes "15550100".
        For i = 0 To lineAddress.Length - 1
            If Char.IsDigit(lineAddress(i)) Then
                phoneDigits = phoneDigits + lineAddress(i)
            End If
        Next
        Return phoneDigits
    End Function
End Class
