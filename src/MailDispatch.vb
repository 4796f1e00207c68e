''' <summary>
''' TextBody starts as an empty string; every other property starts as Nothing.
''' </summary>
Public NotInheritable Class MailDispatch
    Public Property Recipients As List(Of MailRecipient)
    Public Property SenderAddress As String
    Public Property SenderName As String
    Public Property Subject As String
    Public Property TextBody As String
    Public Property HtmlBody As String
    Public Property Message As Net.Mail.MailMessage
    Public Property Attachments As List(Of String)

    Public Sub New()

        TextBody = String.Empty

    End Sub
End Class
