' Stand-in for the commercial WinFormHtmlEditor control, which no package registry serves. It holds
' only the members that MailMerge.SendMail sets and ComposeForm uses: the HTML is shown and edited as
' source text, and Content builds the mail with the local images embedded.
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Namespace SpiceLogic.HtmlEditorControl.Domain.BOs

    Public Enum HtmlContentTypes
        DocumentHtml
    End Enum

    Public Enum ScrollBarVisibility
        [Default]
    End Enum

End Namespace

Namespace SpiceLogic.WinHTMLEditor.WinForm

    Public Class WinFormHtmlEditor
        Inherits UserControl

        Private ReadOnly SourceText As New TextBox With {.Multiline = True, .ScrollBars = Windows.Forms.ScrollBars.Both, .Dock = DockStyle.Fill}

        ''' <summary>
        ''' These properties, and those of the option classes below, only keep what is assigned.
        ''' Unlike in the control, none of them alters the document, its display or the mail that
        ''' Content builds.
        ''' </summary>
        Public Property BackgroundImagePath As String
        Public Property BaseUrl As String
        Public Property BodyColor As Color
        Public Property BodyCSSClassName As String
        ''' <summary>
        ''' BodyHtml is stored apart from DocumentHtml, so setting one leaves the other as it was;
        ''' in the control it reads and writes the body of the same document.
        ''' </summary>
        Public Property BodyHtml As String
        Public Property BodyStyle As String
        Public Property Charset As String
        Public Shadows Property DefaultForeColor As Color
        Public Property DocumentCSSFilePath As String
        Public Property DocumentTitle As String
        Public Property EditorContextMenuStrip As ContextMenuStrip
        Public Property HeaderStyleContent As String
        Public Property HeaderStyleContentElementID As String
        Public Property ScrollBarSetting As SpiceLogic.HtmlEditorControl.Domain.BOs.ScrollBarVisibility
        Public ReadOnly Property Options As New EditorOptions
        Public ReadOnly Property SpellCheckOptions As New SpellCheckSettings
        Public ReadOnly Property Content As EditorContent

        Public Sub New()
            Controls.Add(SourceText)
            Content = New EditorContent(Me)
        End Sub

        Public Property DocumentHtml As String
            Get
                Return SourceText.Text
            End Get
            Set(ByVal value As String)
                SourceText.Text = value
            End Set
        End Property

    End Class

    Public Class EditorOptions
        Public Property ConvertFileUrlsToLocalPaths As Boolean
        Public Property CustomDOCTYPE As String
        Public Property DefaultHtmlType As SpiceLogic.HtmlEditorControl.Domain.BOs.HtmlContentTypes
        Public Property FooterTagNavigatorFont As Font
        Public Property FooterTagNavigatorTextColor As Color
        Public ReadOnly Property FTPSettingsForRemoteResources As New FtpSettings
        Public Property ZeroBorderTableGuidelineCSS As String
    End Class

    Public Class FtpSettings
        Public Property Host As String
        Public Property Password As String
        Public Property RemoteFolderPath As String
        Public Property UrlOfTheRemoteFolderPath As String
        Public Property UserName As String
    End Class

    Public Class SpellCheckSettings
        Public Property CurlyUnderlineImageFilePath As String
        Public Property DictionaryFilePath As String
        Public Property UserDictionaryFilePath As String
        Public Property WaitAlertMessage As String
    End Class

    Public Class EditorContent
        Private Shared ReadOnly ImageSource As New Regex("(<img\s[^>]*?src=[""'])([^""']+)([""'])", RegexOptions.IgnoreCase)
        Private ReadOnly Editor As WinFormHtmlEditor

        Friend Sub New(ByVal owner As WinFormHtmlEditor)
            Editor = owner
        End Sub

        ''' <summary>
        ''' The mail's HTML view is the document; every img src that names a local file becomes a
        ''' linked resource of that view, referred to by its cid.
        ''' </summary>
        Public Function GetEmailMessageWithLocalImagesEmbedded() As MailMessage
            Dim images As New List(Of LinkedResource)
            Dim html As String = ImageSource.Replace(Editor.DocumentHtml,
                Function(m As Match) As String
                    Dim file As String = m.Groups(2).Value
                    If file.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then file = New Uri(file).LocalPath
                    If Not IO.File.Exists(file) Then Return m.Value
                    Dim extension As String = Path.GetExtension(file).TrimStart("."c).ToLower()
                    Dim image As New LinkedResource(file, "image/" & If(extension = "jpg", "jpeg", extension))
                    image.ContentId = "image" & (images.Count + 1).ToString()
                    images.Add(image)
                    Return m.Groups(1).Value & "cid:" & image.ContentId & m.Groups(3).Value
                End Function)
            Dim view As AlternateView = AlternateView.CreateAlternateViewFromString(html, Nothing, "text/html")
            For Each image As LinkedResource In images
                view.LinkedResources.Add(image)
            Next
            Dim mail As New MailMessage
            mail.AlternateViews.Add(view)
            Return mail
        End Function
    End Class

End Namespace
