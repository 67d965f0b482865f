' Stand-in for OpenNETCF.Tapi: one cellular line and no telephony service behind it. The line's
' number comes from the environment variable TAPI_PHONE_NUMBER.
Namespace Tapi

    Public Class Tapi
        Public hLineApp As IntPtr
        Public NumDevices As Integer

        Public Sub Initialize()
            ' Sets a fixed handle and one device without opening any telephony service, where
            ' OpenNETCF's Initialize starts TAPI and counts the system's lines.
            hLineApp = New IntPtr(1)
            NumDevices = 1
        End Sub

        Public Function NegotiateVersion(ByVal deviceID As Integer) As Integer
            ' Ignores the device and returns a fixed version instead of negotiating one with the
            ' service provider.
            Return &H20000
        End Function

        Public Sub Shutdown()
            hLineApp = IntPtr.Zero
        End Sub
    End Class

    ''' <summary>
    ''' A TAPI structure in a byte buffer: the total, needed and used sizes come first, then the
    ''' offset and size of one variable-length string.
    ''' </summary>
    Public MustInherit Class TapiStructure
        Public Data As Byte()
        Public dwNeededSize As Integer

        Protected Sub New(ByVal size As Integer)
            Data = New Byte(size - 1) {}
        End Sub

        Public Sub Store()
            BitConverter.GetBytes(Data.Length).CopyTo(Data, 0)
        End Sub

        Public Overridable Sub Load()
            dwNeededSize = BitConverter.ToInt32(Data, 4)
        End Sub

        Friend Shared Function Fill(ByVal buffer As Byte(), ByVal sizeAt As Integer, ByVal text As String) As Integer
            Dim textBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(text & ChrW(0))
            Dim offset As Integer = sizeAt + 8
            Dim needed As Integer = offset + textBytes.Length
            BitConverter.GetBytes(needed).CopyTo(buffer, 4)
            If buffer.Length < needed Then
                Return NativeTapi.LINEERR_STRUCTURETOOSMALL
            End If
            BitConverter.GetBytes(needed).CopyTo(buffer, 8)
            BitConverter.GetBytes(textBytes.Length).CopyTo(buffer, sizeAt)
            BitConverter.GetBytes(offset).CopyTo(buffer, sizeAt + 4)
            textBytes.CopyTo(buffer, offset)
            Return 0
        End Function
    End Class

    Public Class LINEDEVCAPS
        Inherits TapiStructure
        Public ProviderName As String

        Public Sub New(ByVal size As Integer)
            MyBase.New(size)
        End Sub

        Public Overrides Sub Load()
            MyBase.Load()
            ProviderName = System.Text.Encoding.Unicode.GetString(Data, BitConverter.ToInt32(Data, 16), BitConverter.ToInt32(Data, 12)).TrimEnd(ChrW(0))
        End Sub
    End Class

    Public Class LINEADDRESSCAPS
        Inherits TapiStructure
        Public dwAddressSize As Integer
        Public dwAddressOffset As Integer

        Public Sub New(ByVal size As Integer)
            MyBase.New(size)
        End Sub

        Public Overrides Sub Load()
            MyBase.Load()
            dwAddressSize = BitConverter.ToInt32(Data, 16)
            dwAddressOffset = BitConverter.ToInt32(Data, 20)
        End Sub
    End Class

    Public Class NativeTapi
        Public Const LINEERR_STRUCTURETOOSMALL As Integer = &H8000004D

        Public Shared Function lineGetDevCaps(ByVal hLineApp As IntPtr, ByVal deviceID As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByVal buffer As Byte()) As Integer
            ' Ignores the handle, device and versions and always fills in the same provider name.
            Return TapiStructure.Fill(buffer, 12, "Cellular TAPI Service Provider")
        End Function

        Public Shared Function lineGetAddressCaps(ByVal hLineApp As IntPtr, ByVal deviceID As Integer, ByVal addressID As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByVal buffer As Byte()) As Integer
            Return TapiStructure.Fill(buffer, 16, Environment.GetEnvironmentVariable("TAPI_PHONE_NUMBER") & "")
        End Function
    End Class

End Namespace
