' Stand-in for Outlook's interop assembly: Outlook is a host program that no package registry
' serves. It holds only what Outlook2 calls. Its accounts are the display names listed in the
' environment variable OUTLOOK_ACCOUNTS, separated by ";". Send and Display print the message.

Public Enum OlItemType
    olMailItem = 0
End Enum

Public Enum OlBodyFormat
    olFormatHTML = 2
End Enum

Public Class Application
    ''' <summary>
    ''' ItemType is ignored and a MailItem always comes back, whereas Outlook creates an item of the
    ''' type asked for.
    ''' </summary>
    Public Function CreateItem(ByVal ItemType As OlItemType) As Object
        Return New MailItem
    End Function
End Class

Public Class [NameSpace]
    Public ReadOnly Property Accounts As New Accounts
End Class

Public Class Accounts
    Private ReadOnly Names As String() = If(Environment.GetEnvironmentVariable("OUTLOOK_ACCOUNTS"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

    Public ReadOnly Property Count As Integer
        Get
            Return Names.Length
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As Account
        Return New Account With {.DisplayName = Names(CInt(Index) - 1)}
    End Function
End Class

Public Class Account
    Public Property DisplayName As String
End Class

Public Class Recipient
    Public Property Address As String
    Public Property Type As Integer
End Class

Public Class Recipients
    Inherits List(Of Recipient)

    Public Overloads Function Add(ByVal Name As String) As Recipient
        Dim entry As New Recipient With {.Address = Name}
        MyBase.Add(entry)
        Return entry
    End Function
End Class

Public Class PropertyAccessor
    Public ReadOnly Property Values As New Dictionary(Of String, Object)

    Public Sub SetProperty(ByVal SchemaName As String, ByVal Value As Object)
        Values(SchemaName) = Value
    End Sub
End Class

Public Class Attachment
    Public Property Source As Object
    Public ReadOnly Property PropertySet As New PropertyAccessor
End Class

Public Class Attachments
    Inherits List(Of Attachment)

    ''' <summary>
    ''' Type, Position and DisplayName are ignored and Source is kept unchecked, whereas Outlook
    ''' copies the file into the item and raises an error when it cannot be found.
    ''' </summary>
    Public Overloads Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
        Dim entry As New Attachment With {.Source = Source}
        MyBase.Add(entry)
        Return entry
    End Function
End Class

Public Class MailItem
    Public ReadOnly Property Session As New [NameSpace]
    Public Property SendUsingAccount As Account
    Public ReadOnly Property Recipients As New Recipients
    Public ReadOnly Property Attachments As New Attachments
    Public Property Subject As String
    Public Property BodyFormat As OlBodyFormat
    Public Property HTMLBody As String

    Public Sub Send()
        Print("Send")
    End Sub

    Public Sub Display(Optional ByVal Modal As Object = Nothing)
        Print("Display")
    End Sub

    Private Sub Print(ByVal action As String)
        Console.WriteLine("Outlook {0}: account {1}", action, If(SendUsingAccount Is Nothing, "(default)", SendUsingAccount.DisplayName))
        For Each entry As Recipient In Recipients
            Console.WriteLine("  recipient {0} (type {1})", entry.Address, entry.Type)
        Next
        Console.WriteLine("  subject {0}", Subject)
        For Each entry As Attachment In Attachments
            Console.WriteLine("  attachment {0}", entry.Source)
        Next
        Console.WriteLine(HTMLBody)
    End Sub
End Class
