''' <summary>
''' Host starts as an empty string; every other property starts as Nothing.
''' </summary>
Public NotInheritable Class MailDispatch
    Public Property Recipients As List(Of MailRecipient)
    Public Property Subject As String
    Public Property Body As String
    Public Property Sender As String
    Public Property Host As String
    Public Property Username As String
    Public Property Message As Net.Mail.MailMessage
    Public Property Attachments As List(Of String)

    Public Sub New()

        Host = String.Empty

    End Sub
End Class
