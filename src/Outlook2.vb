' Builds an Outlook mail item from a MailDispatch object and either sends it or opens it for
' manual handling. Send picks the sending account and adds recipients, file attachments, the
' subject and the HTML body. It then passes the item to SetInlineImages, which points each img src
' at a cid: reference and attaches the referenced file under that content id. GetMimeType supplies
' each inline attachment's MIME type from the Windows registry. The body must be set before
' SetInlineImages runs, because that function reads HTMLBody back from the item.
Imports Microsoft.office.interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Text.RegularExpressions
Imports System.IO
Imports Microsoft.Win32

Public Class Outlook2

    ''' <summary>
    ''' Only the exact value "SEND" sends the item. Any other value shows it in an Outlook window
    ''' instead. SendOrOpen is passed by value, so clearing it below affects only this call.
    ''' </summary>
    Public Sub Send(ByRef mailObject As MailDispatch, SendOrOpen As String)
        Dim oOutlookApplication As Microsoft.Office.Interop.Outlook.Application
        Dim OutlookMessage As Microsoft.Office.Interop.Outlook.MailItem
        oOutlookApplication = New Microsoft.Office.Interop.Outlook.Application()
        Dim AccountFound As Boolean = False
        OutlookMessage = oOutlookApplication.CreateItem(OlItemType.olMailItem)
        Dim oSession As Microsoft.Office.Interop.Outlook.[NameSpace] = OutlookMessage.Session
        Dim oAccounts As Microsoft.Office.Interop.Outlook.Accounts = oSession.Accounts
        Dim i As Integer
        ' Outlook collections are 1-based. The first account whose display name equals
        ' mailObject.SenderAddress, ignoring case, becomes the sending account.
        For i = 1 To oAccounts.Count
            Dim oAccount As Microsoft.Office.Interop.Outlook.Account = oAccounts.Item(i)
            If oAccount.DisplayName.ToLower = mailObject.SenderAddress.ToLower Then
                OutlookMessage.SendUsingAccount = oAccount
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oAccount)
                AccountFound = True
                Exit For
            End If
        Next
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oAccounts)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession)
        ' When no account matches and ForceSend is off, clearing SendOrOpen makes the message
        ' display instead of sending. When ForceSend is on, the item goes out with
        ' SendUsingAccount left unset.
        If Not AccountFound And My.Settings.ForceSend = False Then
            SendOrOpen = ""
            MsgBox("Mail lijkt niet uit account " & mailObject.SenderAddress & " te komen. Handmatige actie vereist.")
        End If
        If Not mailObject.Recipients Is Nothing Then
            For Each item As MailRecipient In mailObject.Recipients
                Dim recipient
                ' Entries whose RecipientType is not exactly "CC", "BCC" or "TO" are skipped.
                Select Case item.RecipientType
                    Case "CC"
                        recipient = OutlookMessage.Recipients.Add(item.Address)
                        recipient.Type = 2
                    Case "BCC"
                        recipient = OutlookMessage.Recipients.Add(item.Address)
                        recipient.Type = 3
                    Case "TO"
                        recipient = OutlookMessage.Recipients.Add(item.Address)
                        recipient.Type = 1
                End Select
            Next
        End If
        If Not mailObject.Attachments Is Nothing Then
            ' Each entry is passed to Outlook as the attachment source. Type.Missing leaves the
            ' other optional arguments at their defaults.
            For Each item As String In mailObject.Attachments
                OutlookMessage.Attachments.Add(item, Type.Missing, Type.Missing, Type.Missing)
            Next
        End If
        OutlookMessage.Subject = mailObject.Subject
        OutlookMessage.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatHTML
        OutlookMessage.HTMLBody = mailObject.HtmlBody
        SetInlineImages(oOutlookApplication, OutlookMessage)
        If SendOrOpen = "SEND" Then
            OutlookMessage.Send()
        Else
            OutlookMessage.Display(Type.Missing)
        End If
        OutlookMessage = Nothing
        oOutlookApplication = Nothing
    End Sub

    ''' <summary>
    ''' Each img tag's quoted src is replaced everywhere in the HTML by a numbered cid. For example,
    ''' sources C:\a.png and then C:\b.jpg become cid:att-1 and cid:att-2, and each file is attached
    ''' under content id att-1 or att-2. Errors while attaching are swallowed, so a src is still
    ''' rewritten even when its file could not be attached.
    ''' </summary>
    Private Function SetInlineImages(ByRef oOutlook As Object, ByRef OutlookMessage As Object) As Boolean
        Dim sHTML As String = OutlookMessage.HTMLBody
        Dim regSrc As New Regex("<img\s[^>]*?src=""(.*?)""[^>]*>", RegexOptions.IgnoreCase)
        Dim iCount As Integer = 0
        Dim mimeType As String
        Dim Matches As MatchCollection = regSrc.Matches(sHTML)

        If Matches.Count > 0 Then
            For Each match As Match In Matches

                iCount += 1
                sHTML = sHTML.Replace(match.Groups(1).Value, "cid:att-" & iCount.ToString)

                Try

                    Dim oAttachment As Object = OutlookMessage.Attachments.Add(match.Groups(1).Value)
                    mimeType = GetMimeType(match.Groups(1).Value)
                    ' The first property receives the MIME type, and the second receives the
                    ' content id that matches the cid: reference written into the HTML above.
                    oAttachment.PropertySet.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001F", mimeType)
                    oAttachment.PropertySet.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F", "att-" & iCount.ToString)
                Catch ex As System.Exception

                End Try

            Next
        End If

        ' The rewritten HTML replaces the body only after every match is handled, and the function
        ' returns True in every case.
        OutlookMessage.HTMLBody = sHTML
        Return True
    End Function
    Private Function SetInlineImagesWerktMetInteropBah() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The file extension is lowercased and looked up under HKEY_CLASSES_ROOT, so "Logo.PNG" is
    ''' looked up as ".png". That key's "Content Type" value is returned, or "application/unknown"
    ''' when the key or the value is absent.
    ''' </summary>
    Private Function GetMimeType(ByVal fileName As String) As String
        Dim mimeType As String = "application/unknown"
        Dim ext As String = System.IO.Path.GetExtension(fileName).ToLower()
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ext)
        If regKey IsNot Nothing AndAlso regKey.GetValue("Content Type") IsNot Nothing Then
            mimeType = regKey.GetValue("Content Type").ToString()
        End If
        Return mimeType
    End Function


End Class
