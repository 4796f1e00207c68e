Imports System.Net.Mail

Public Class MailPartsTests

    <Fact>
    Public Sub HtmlBecomesPlainTextWithLineBreaksAndDecodedEntities()
        Dim html As String = "<html><head><style>p {color: red}</style></head><body>" & vbCrLf &
            "<p class=""greeting"">Dear <b>Ms</b> M&uuml;ller,</p><div>first line<br/>second   &amp; last</div></body></html>"

        ' Worked through, the head and its style go. The line break after body turns into one
        ' space that Trim later removes. The </p> and <br/> tags become line breaks, and the
        ' closing div adds one more that Trim drops. The three spaces stay because they hold no
        ' line break.
        Assert.Equal("Dear Ms Müller," & vbCrLf & "first line" & vbCrLf & "second   & last", New HtmlFormatter().ToPlainText(html))
    End Sub

    <Fact>
    Public Sub WritesTheMailAsAnEmlFile()
        Dim mail As New MailMessage("sender@example.com", "reader@example.org", "Invoice 17", "<p>Your invoice</p>")
        mail.IsBodyHtml = True
        Dim file As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".eml")

        MessageFileWriter.Write(mail, file)

        Dim text As String = IO.File.ReadAllText(file)
        Assert.Contains("From: sender@example.com", text)
        Assert.Contains("To: reader@example.org", text)
        Assert.Contains("Subject: Invoice 17", text)
        Assert.Contains("<p>Your invoice</p>", text)
    End Sub

    <Fact>
    Public Sub AnAddressIsFoundInsideTextButNeedsALastLabelOfTwoLettersAndAnAt()
        Assert.True(UtilityFunctions.MatchesPattern("Anna Berg <anna.berg@mail.example.de>"))
        Assert.False(UtilityFunctions.MatchesPattern("anna@example.d"))
        Assert.False(UtilityFunctions.MatchesPattern("anna.example.de"))
    End Sub

    <Fact>
    Public Sub StripPatternRemovesEveryTag()
        Dim text As Object = "<p>Hello <b>you</b></p>"

        ' Since text is an Object checked again after the call, StripPattern must write its result
        ' back into the argument as well as return it.
        Assert.Equal("Hello you", UtilityFunctions.StripPattern(text))
        Assert.Equal("Hello you", text)
    End Sub

End Class
