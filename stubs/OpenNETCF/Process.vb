' Stand-in for OpenNETCF.Diagnostics.Process: hands on to System.Diagnostics.Process. A program
' named without a folder is looked for beside this program, where the device keeps its tools.
Namespace Diagnostics

    Public Class Process
        Public Shared Function Start(ByVal fileName As String, ByVal arguments As String) As System.Diagnostics.Process
            Dim besideProgram As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetType(Process).Assembly.Location), fileName)
            If System.IO.File.Exists(besideProgram) Then
                fileName = besideProgram
            End If
            Dim info As New System.Diagnostics.ProcessStartInfo(fileName, arguments)
            info.UseShellExecute = False
            Return System.Diagnostics.Process.Start(info)
        End Function
    End Class

End Namespace
