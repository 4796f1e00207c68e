''' <summary>
''' Holds one address together with the name shown beside it.
''' </summary>
Public NotInheritable Class MailRecipient

    Public Property Address As String
    Public Property DisplayName As String

End Class
