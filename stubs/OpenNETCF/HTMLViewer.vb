' Stand-in for OpenNETCF.Windows.Forms.HTMLViewer: no HTML renderer, a read-only text box that
' shows the text of the page with its tags taken out.
Namespace Windows.Forms

    Public Class HTMLViewer
        Inherits System.Windows.Forms.TextBox

        Private sourceValue As String = ""

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = System.Windows.Forms.ScrollBars.Both
        End Sub

        Public Shadows Sub Clear()
            Source = ""
        End Sub

        Public Property Source() As String
            Get
                Return sourceValue
            End Get
            Set(ByVal value As String)
                sourceValue = value
                Dim rows As String = System.Text.RegularExpressions.Regex.Replace(value, "</tr>|<br>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Text = System.Text.RegularExpressions.Regex.Replace(rows, "<[^>]*>", " ")
            End Set
        End Property
    End Class

End Namespace
