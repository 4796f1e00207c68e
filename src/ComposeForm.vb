Imports System.Data.Odbc

Public NotInheritable Class ComposeForm
    Private oMerge As MailMerge

    ''' <summary>
    ''' Loads the record's mail with MailMerge and shows it for review: sender, recipients, subject,
    ''' HTML body and attachments.
    ''' </summary>
    Public Sub LoadMessage(ByVal sBasePath As String, ByVal lId As Long, ByVal oConnection As OdbcConnection)
        oMerge = New MailMerge(sBasePath, lId, oConnection)

        With oMerge.Content
            SenderText.Text = .SenderName & " <" & .SenderAddress & ">"
            If .Recipients IsNot Nothing Then
                For Each oRecipient As MailRecipient In .Recipients
                    RecipientList.Items.Add(oRecipient.RecipientType & ": " & oRecipient.Address)
                Next
            End If
            SubjectText.Text = .Subject
            HtmlEditor.DocumentHtml = .HtmlBody
            If .Attachments IsNot Nothing Then AttachmentList.Items.AddRange(.Attachments.ToArray)
        End With
    End Sub

    ''' <summary>
    ''' The edited subject and body go back into Content, and the mail is built anew from them.
    ''' </summary>
    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendButton.Click
        With oMerge.Content
            .Subject = SubjectText.Text
            .HtmlBody = HtmlEditor.DocumentHtml
            .TextBody = New HtmlFormatter().ToPlainText(.HtmlBody)
            .Message = Nothing
        End With

        oMerge.SendMail(My.Settings.Send)
        Close()
    End Sub

End Class
