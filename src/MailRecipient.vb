''' <summary>
''' Holds one address together with its recipient type: "TO", "CC" or "BCC".
''' </summary>
Public NotInheritable Class MailRecipient

    Public Property Address As String
    Public Property RecipientType As String

End Class
