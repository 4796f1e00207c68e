Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Turns an HTML body into the plain text sent beside it.
''' </summary>
Public NotInheritable Class HtmlFormatter

    ''' <summary>
    ''' Head, style and script parts are dropped; line breaks in the source read as spaces, and br
    ''' and the ends of p and div become line breaks. Then the tags go and entities are decoded.
    ''' </summary>
    Public Function ToPlainText(ByVal sHtml As String) As String
        Dim sText As String = Regex.Replace(sHtml, "<(head|style|script)\b.*?</\1\s*>", String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        sText = Regex.Replace(sText, "\s*[\r\n]+\s*", " ")
        sText = Regex.Replace(sText, "<br\s*/?>|</(p|div)\s*>", vbCrLf, RegexOptions.IgnoreCase)
        sText = Regex.Replace(sText, "<[^>]*>", String.Empty)

        Return WebUtility.HtmlDecode(sText).Trim
    End Function

End Class
