Imports System.Net.Mail

Public NotInheritable Class ExportForm

    ''' <summary>
    ''' Loads the record's mail with MailMerge over MainForm's open connection, asks for the target
    ''' path and writes the mail there as an .eml file. A failure is shown, not thrown.
    ''' </summary>
    Public Sub ExportMessage(ByVal sBasePath As String, ByVal lId As Long)
        Dim oMerge As New MailMerge(sBasePath, lId, My.Forms.MainForm.Connection)
        Dim oDialog As New InputDialog(sBasePath & lId.ToString & ".eml")
        Dim oMail As New MailMessage

        Show()
        oDialog.ShowDialog()

        Try
            With oMerge.Content
                oMail.From = New MailAddress(.SenderAddress, .SenderName)
                If .Recipients IsNot Nothing Then
                    For Each oRecipient As MailRecipient In .Recipients
                        Select Case oRecipient.RecipientType
                            Case "CC"
                                oMail.CC.Add(oRecipient.Address)
                            Case "BCC"
                                oMail.Bcc.Add(oRecipient.Address)
                            Case "TO"
                                oMail.To.Add(oRecipient.Address)
                        End Select
                    Next
                End If
                oMail.Subject = .Subject
                oMail.Body = .HtmlBody
                oMail.IsBodyHtml = True
            End With

            MessageFileWriter.Write(oMail, oDialog.Result)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text)
        End Try

        Close()
    End Sub

End Class
