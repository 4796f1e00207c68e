Imports System.IO
Imports System.Text.RegularExpressions
Imports MailKit.Net.Smtp
Imports MimeKit
Imports SpiceLogic.WinHTMLEditor.WinForm

''' <summary>
''' Gathers a job's recipients, sender, attachments and, when the job header names a stored message,
''' a template merged with record data into Content. It then sends Content through SMTP with
''' MailKit/MimeKit, writes it to a file for a viewer, or hands it to a late-bound COM mail client.
''' All database work runs on the ODBC connection given to the constructor. Placeholder values are
''' cached per family in dictionaries that are filled lazily, the first time a matching name is
''' seen.
''' </summary>
Public NotInheritable Class MailMerge

    ''' <summary>
    ''' Connection handed in by the constructor. Every command in this class is bound to it, and the
    ''' class never opens or closes it, so the caller must keep it open for the object's whole life.
    ''' </summary>
    Private db As Odbc.OdbcConnection
    ''' <summary>
    ''' Shared reader reused by the constructor's readers, LoadMessage, LoadSenderSettings,
    ''' FillRecordCombo, BuildHistoryText, GetFirstValue and the save and status methods. Each
    ''' assignment replaces the previous reader, so no caller can expect dc to survive a call into
    ''' another method of this class. MergeTemplateFile also closes it.
    ''' </summary>
    Private dc As Odbc.OdbcDataReader
    ''' <summary>
    ''' Columns 1..3 of rows 1..600 hold, for each row of FillRecordCombo's second query, the
    ''' formatted id, the grouping text and a third value; row 0 and column 0 are never written.
    ''' FillComboByKey reads these cells back, so FillRecordCombo must run first. Rows are
    ''' overwritten but never cleared, so a shorter later result leaves older rows beyond it.
    ''' </summary>
    Private sRecordTable(600, 3) As String

    ''' <summary>
    ''' Folder prefix joined by plain concatenation, with no separator added, to the settings file
    ''' name, the two include templates and the files written for a viewer.
    ''' </summary>
    Private sBasePath As String
    ''' <summary>
    ''' Record the job belongs to, from header column 2. A value above 0 selects the record-keyed
    ''' placeholder query, filter column 10, the linked-field branch and the linked-id refresh in
    ''' CreateMessageRecord and SaveDraft; 0 switches these to lFallbackId.
    ''' </summary>
    Private lRecordId As Long
    ''' <summary>
    ''' From header column 4. CreateMessageRecord and SaveDraft replace it with a value queried for
    ''' lRecordId, and it is written into history rows when lRecordId &gt; 0.
    ''' </summary>
    Private lLinkedId As Long
    ''' <summary>
    ''' From header column 5 and used in place of lRecordId when that is 0. CreateMessageRecord and
    ''' SaveDraft reset it to 0 whenever they refresh lLinkedId.
    ''' </summary>
    Private lFallbackId As Long
    ''' <summary>
    ''' Header column 3. It keys ReadSenderInfo and LookupSenderText and fills the sender field of
    ''' every history row written here.
    ''' </summary>
    Private lSenderId As Long
    ''' <summary>
    ''' Header columns 7, 8, 9 and 12, in that order. They are substituted verbatim for fixed
    ''' placeholder names before any other placeholder branch is tried, and stay empty when the
    ''' column is null.
    ''' </summary>
    Private sAccountText1 As String = String.Empty
    Private sAccountText2 As String = String.Empty
    Private sAccountText3 As String = String.Empty
    Private sAccountText4 As String = String.Empty
    ''' <summary>
    ''' Job key from the constructor. Recipients and attachments are read and saved under it, and
    ''' UpdateStatus marks it after a send attempt.
    ''' </summary>
    Private lJobId As Long
    ''' <summary>
    ''' Sender from header columns 1 and 6. A null address column becomes an empty string through
    ''' ToString. These values are the fallback when a stored message carries no sender of its own.
    ''' </summary>
    Private sSenderAddress As String
    Private sSenderName As String
    Private bDebug As Boolean = My.Settings.debug

    ''' <summary>
    ''' Message under construction. The constructor fills it directly when no stored message exists.
    ''' LoadMessage replaces it with a fresh instance, so references taken earlier keep pointing at
    ''' the old object.
    ''' </summary>
    Public Content As New MailDispatch
    ''' <summary>
    ''' Message id from header column 0, or 0 when the header has no row or a null there. A value
    ''' above 0 means LoadMessage merged a stored message into Content.
    ''' </summary>
    Public LoadedId As Long

    ''' <summary>
    ''' Debug log path: the application folder plus a StringResolver.kz name pattern filled by
    ''' String.Format with today's date, so each day gets its own file. Every debug line in this
    ''' class is appended here when My.Settings.debug is set.
    ''' </summary>
    Private sDebugFileName As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & StringResolver.kz(564805327), Date.Today.ToString(StringResolver.kz(564805158)))
    ''' <summary>
    ''' Indexes 0..32 exist but only 0..31 are ever filled. A placeholder number n reads index n-1,
    ''' so number 33 yields Nothing, which becomes an empty value, while 34 or more throws and is
    ''' caught per placeholder.
    ''' </summary>
    Private sExtraFields(32) As String
    ''' <summary>
    ''' Set after the first LoadExtraFields call so the 32 values are read at most once per
    ''' instance, even when that read found no row or failed.
    ''' </summary>
    Private bExtraFieldsLoaded As Boolean = False

    ''' <summary>
    ''' Per-family caches keyed by column name or computed key. Each is filled by its loader only
    ''' while its Count is 0. A query that returns no row therefore leaves its cache empty, and the
    ''' query runs again for every later token of that family.
    ''' </summary>
    Private dictPrimaryFields As New Dictionary(Of String, String)
    Private dictSecondaryFields As New Dictionary(Of String, String)
    Private dictAmountFields As New Dictionary(Of String, String)
    Private dictPositionFields As New Dictionary(Of String, String)
    Private dictLinkedFields As New Dictionary(Of String, String)
    Private dictReserved1 As New Dictionary(Of String, String)
    Private dictReserved2 As New Dictionary(Of String, String)

    ''' <summary>
    ''' Taken from header column 10 when lRecordId &gt; 0, otherwise from column 11. FillRecordCombo
    ''' builds a different list query when it is 0.
    ''' </summary>
    Private lFilterId As Long
    ''' <summary>
    ''' Format applied to Date columns by every loader. It is set only in LoadTranslations, which
    ''' both merge methods call before any loader runs, so a loader called any other way would see
    ''' it unset.
    ''' </summary>
    Private sDateFormat As String

    ''' <summary>
    ''' Key is a placeholder name, a StringResolver.kz separator and the raw column value; the value
    ''' is the display text. LoadTranslations fills it, and its Add calls would throw on a second
    ''' run, hence the Count checks before each call.
    ''' </summary>
    Private dictTranslations As New Dictionary(Of String, String)
    ''' <summary>
    ''' One row of the record (or fallback) query, keyed by column name. It is the default lookup
    ''' for any placeholder name that no earlier branch claims.
    ''' </summary>
    Private dictPlaceholders As New Dictionary(Of String, String)
    Private dictSummaryFields As New Dictionary(Of String, String)

    ''' <summary>
    ''' Order matters here. Recipients are read first, then ReadJobHeader sets lRecordId, the sender
    ''' and the ids that every later query uses. When a message id comes back, LoadMessage rebuilds
    ''' Content from that message and rereads the recipients. Otherwise only the job's attachment
    ''' list and the header sender are applied, and no subject or body is set.
    ''' </summary>
    Public Sub New(ByVal pl_sBasePath As String, ByVal pl_lJobId As Long, ByRef oOdbcConnection As Odbc.OdbcConnection)

        lJobId = pl_lJobId
        db = oOdbcConnection
        sBasePath = pl_sBasePath

        ' The Boolean result is ignored; any failure has already been shown in a message box.
        ReadRecipients(pl_lJobId)

        LoadedId = ReadJobHeader(pl_lJobId)
        If LoadedId > 0 Then
            LoadMessage(LoadedId)
        Else
            ReadAttachments(pl_lJobId)
            ApplyDefaultSender()
        End If
    End Sub

    ''' <summary>
    ''' Each row gives an address cell (column 0) and a recipient type (column 1). A cell passing
    ''' UtilityFunctions.MatchesPattern is split on a StringResolver.kz separator, and each part
    ''' becomes a recipient of that row's type, so a cell holding two separated addresses yields two
    ''' entries. A cell failing the pattern is skipped and makes the result False while other rows
    ''' still load. Null cells are skipped silently.
    ''' </summary>
    Private Function ReadRecipients(ByVal lId As Long) As Boolean
        Dim sSQL As String
        Dim sAddress As String
        Dim sParts() As String
        Dim bSuccess As Boolean = True

        Dim lRecipients As New List(Of MailRecipient)

        Try
            sSQL = StringResolver.kz(564799667) & lId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)

            dc = oCmd.ExecuteReader()

            While dc.Read
                If Not IsDBNull(dc.GetValue(0)) Then
                    sAddress = CStr(dc.GetValue(0))

                    If UtilityFunctions.MatchesPattern(sAddress) Then
                        sParts = Split(sAddress, StringResolver.kz(564802978))

                        Dim iCount As Integer = sParts.Count

                        ' Split returns at least one element, so a cell without the separator
                        ' still gives one recipient. The loop runs 1..Count and reads index i-1.
                        For i As Integer = 1 To iCount
                            Dim oRecipient As New MailRecipient
                            oRecipient.Address = sParts(i - 1)
                            ' CStr on a null type column throws. The Catch then abandons the whole
                            ' read and leaves Content.Recipients as it was before the call.
                            oRecipient.RecipientType = CStr(dc.GetValue(1))

                            lRecipients.Add(oRecipient)
                        Next
                    Else
                        bSuccess = False
                    End If
                End If
            End While

            ' The list is assigned only after every row is read, so a failure part-way never
            ' publishes a partial list.
            Content.Recipients = lRecipients
            dc.Close()
            oCmd.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564799682))
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Lists the job's attachment paths from column 0 and keeps only files that exist at this
    ''' moment, so a file deleted since it was recorded silently drops out. A null path makes CStr
    ''' throw, and the Catch then leaves Content.Attachments unchanged.
    ''' </summary>
    Private Sub ReadAttachments(ByVal lId As Long)

        Dim sSQL As String
        Dim sFile As String

        Dim liste_Anlagen As New List(Of String)

        Try
            sSQL = StringResolver.kz(564799702) & lId.ToString

            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            While dc.Read
                sFile = CStr(dc.GetValue(0))

                If File.Exists(sFile) Then
                    liste_Anlagen.Add(sFile)
                End If
            End While

            Content.Attachments = liste_Anlagen
            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564799506))
        End Try
    End Sub

    ''' <summary>
    ''' Copies the header sender into Content only where it is non-empty, so it must run after
    ''' ReadJobHeader. An empty header value leaves whatever Content already had.
    ''' </summary>
    Private Sub ApplyDefaultSender()

        If sSenderAddress IsNot Nothing AndAlso sSenderAddress.Length > 0 Then
            Content.SenderAddress = sSenderAddress
        End If

        If sSenderName IsNot Nothing AndAlso sSenderName.Length > 0 Then
            Content.SenderName = sSenderName
        End If

    End Sub

    ''' <summary>
    ''' Reads every row the header query returns. With more than one row, later non-null values
    ''' overwrite earlier ones field by field. Returns column 0 as the message id, or 0 when there
    ''' is no row or a null there, which sends the constructor down the attachments-only path. On
    ''' error it shows a message and returns the id read so far.
    ''' </summary>
    Private Function ReadJobHeader(ByVal lId As Long) As Long
        Dim lResult As Long

        Try
            Dim sSQL As String = StringResolver.kz(564799593) & lId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            While dc.Read
                If Not IsDBNull(dc.GetValue(0)) Then lResult = CLng(dc.GetValue(0))
                If Not IsDBNull(dc.GetValue(2)) Then lRecordId = CLng(dc.GetValue(2))
                If Not IsDBNull(dc.GetValue(3)) Then lSenderId = CLng(dc.GetValue(3))
                If Not IsDBNull(dc.GetValue(4)) Then lLinkedId = CLng(dc.GetValue(4))
                If Not IsDBNull(dc.GetValue(5)) Then lFallbackId = CLng(dc.GetValue(5))
                If Not IsDBNull(dc.GetValue(7)) Then sAccountText1 = CStr(dc.GetValue(7))
                If Not IsDBNull(dc.GetValue(8)) Then sAccountText2 = CStr(dc.GetValue(8))
                If Not IsDBNull(dc.GetValue(9)) Then sAccountText3 = CStr(dc.GetValue(9))
                If Not IsDBNull(dc.GetValue(12)) Then sAccountText4 = CStr(dc.GetValue(12))

                ' The filter column depends on lRecordId, which may come from this row or, when
                ' column 2 is null here, from an earlier row.
                If lRecordId > 0 Then
                    If Not IsDBNull(dc.GetValue(10)) Then lFilterId = CLng(dc.GetValue(10))
                Else
                    If Not IsDBNull(dc.GetValue(11)) Then lFilterId = CLng(dc.GetValue(11))
                End If

                ' ToString turns a null column into an empty string instead of throwing, unlike
                ' the CStr reads around it.
                sSenderAddress = dc.GetValue(1).ToString
                If Not IsDBNull(dc.GetValue(6)) Then sSenderName = CStr(dc.GetValue(6))
            End While
            dc.Close()

            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564799109))
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Fills indexes 0..31 of sExtraFields from the first 32 columns of one row, with nulls as
    ''' empty. With no row, all 32 become empty. Errors are shown in a message box and the method
    ''' still returns True, so a failed read looks the same as an empty one.
    ''' </summary>
    Private Function LoadExtraFields(ByVal lId As Long) As Boolean

        Try
            Dim sSQL As String = StringResolver.kz(564799128) & lId.ToString
            Dim oReader As Odbc.OdbcDataReader
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            oReader = oCmd.ExecuteReader()

            If oReader.HasRows Then
                For i As Integer = 0 To 31
                    If Not IsDBNull(oReader.GetValue(i)) Then
                        sExtraFields(i) = CStr(oReader.GetValue(i))
                    Else
                        sExtraFields(i) = String.Empty
                    End If
                Next
            Else
                For i As Integer = 0 To 31
                    sExtraFields(i) = String.Empty
                Next
            End If

            oReader.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564799471))
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Queries one value by record id and field number, both appended as text. A null value, no row
    ''' or an error (after a message) all give an empty string. Nothing is cached, so each
    ''' occurrence of such a placeholder costs one query.
    ''' </summary>
    Private Function ReadNumberedField(ByVal lId As Long, ByVal lFieldNo As Long) As String
        Dim sSQL As String
        Dim oReader As Odbc.OdbcDataReader
        Dim sResult As String = String.Empty

        Try
            sSQL = StringResolver.kz(564799428) & lId.ToString & StringResolver.kz(564799232) & lFieldNo.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            oReader = oCmd.ExecuteReader()

            If oReader.HasRows Then
                If Not IsDBNull(oReader.GetValue(0)) Then
                    sResult = CStr(oReader.GetValue(0))
                Else
                    sResult = String.Empty
                End If
            End If

            oReader.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564799258))
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Adds a fixed set of name-plus-value keys mapped to display texts. Dictionary.Add throws on a
    ''' repeated key, so this must run only while dictTranslations is empty, which both callers
    ''' check first. It also sets sDateFormat, which the loaders need for Date columns.
    ''' </summary>
    Private Sub LoadTranslations()

        dictTranslations.Add(StringResolver.kz(564799348), StringResolver.kz(564799306))
        dictTranslations.Add(StringResolver.kz(564799317), StringResolver.kz(564798635))
        dictTranslations.Add(StringResolver.kz(564798644), StringResolver.kz(564798602))
        dictTranslations.Add(StringResolver.kz(564798616), StringResolver.kz(564798702))
        dictTranslations.Add(StringResolver.kz(564798658), StringResolver.kz(564798672))
        dictTranslations.Add(StringResolver.kz(564798510), StringResolver.kz(564798467))
        dictTranslations.Add(StringResolver.kz(564798482), StringResolver.kz(564798567))
        dictTranslations.Add(StringResolver.kz(564798582), StringResolver.kz(564798539))
        dictTranslations.Add(StringResolver.kz(564798554), StringResolver.kz(564798895))
        dictTranslations.Add(StringResolver.kz(564798909), StringResolver.kz(564798865))
        dictTranslations.Add(StringResolver.kz(564798944), StringResolver.kz(564798964))
        dictTranslations.Add(StringResolver.kz(564798916), StringResolver.kz(564798936))
        dictTranslations.Add(StringResolver.kz(564798767), StringResolver.kz(564798723))
        dictTranslations.Add(StringResolver.kz(564798737), StringResolver.kz(564798821))
        dictTranslations.Add(StringResolver.kz(564798846), StringResolver.kz(564798802))
        dictTranslations.Add(StringResolver.kz(564798120), StringResolver.kz(564798142))
        dictTranslations.Add(StringResolver.kz(564798096), StringResolver.kz(564798182))
        dictTranslations.Add(StringResolver.kz(564798200), StringResolver.kz(564798158))
        dictTranslations.Add(StringResolver.kz(564797989), StringResolver.kz(564798011))
        dictTranslations.Add(StringResolver.kz(564797974), StringResolver.kz(564798052))
        dictTranslations.Add(StringResolver.kz(564798074), StringResolver.kz(564798024))
        dictTranslations.Add(StringResolver.kz(564798044), StringResolver.kz(564798386))
        dictTranslations.Add(StringResolver.kz(564798347), StringResolver.kz(564798361))
        dictTranslations.Add(StringResolver.kz(564798441), StringResolver.kz(564798463))
        dictTranslations.Add(StringResolver.kz(564798424), StringResolver.kz(564798255))
        dictTranslations.Add(StringResolver.kz(564798216), StringResolver.kz(564798239))
        dictTranslations.Add(StringResolver.kz(564798328), StringResolver.kz(564798287))
        dictTranslations.Add(StringResolver.kz(564797609), StringResolver.kz(564797628))
        dictTranslations.Add(StringResolver.kz(564797598), StringResolver.kz(564797677))
        dictTranslations.Add(StringResolver.kz(564797638), StringResolver.kz(564797653))
        dictTranslations.Add(StringResolver.kz(564797486), StringResolver.kz(564797501))
        dictTranslations.Add(StringResolver.kz(564797462), StringResolver.kz(564797546))
        dictTranslations.Add(StringResolver.kz(564797558), StringResolver.kz(564797514))
        dictTranslations.Add(StringResolver.kz(564797521), StringResolver.kz(564797861))
        dictTranslations.Add(StringResolver.kz(564797879), StringResolver.kz(564797835))
        dictTranslations.Add(StringResolver.kz(564797846), StringResolver.kz(564797924))
        dictTranslations.Add(StringResolver.kz(564797890), StringResolver.kz(564797904))
        dictTranslations.Add(StringResolver.kz(564797919), StringResolver.kz(564797741))
        dictTranslations.Add(StringResolver.kz(564797752), StringResolver.kz(564797710))
        dictTranslations.Add(StringResolver.kz(564797724), StringResolver.kz(564797810))
        dictTranslations.Add(StringResolver.kz(564797822), StringResolver.kz(564797772))
        dictTranslations.Add(StringResolver.kz(564797092), StringResolver.kz(564797114))
        dictTranslations.Add(StringResolver.kz(564797070), StringResolver.kz(564797084))
        dictTranslations.Add(StringResolver.kz(564797169), StringResolver.kz(564797127))
        dictTranslations.Add(StringResolver.kz(564796989), StringResolver.kz(564796947))
        dictTranslations.Add(StringResolver.kz(564797035), StringResolver.kz(564797049))
        dictTranslations.Add(StringResolver.kz(564797017), StringResolver.kz(564797359))
        dictTranslations.Add(StringResolver.kz(564797322), StringResolver.kz(564797336))
        dictTranslations.Add(StringResolver.kz(564797426), StringResolver.kz(564797376))
        dictTranslations.Add(StringResolver.kz(564797217), StringResolver.kz(564797239))
        dictTranslations.Add(StringResolver.kz(564797213), StringResolver.kz(564797299))
        dictTranslations.Add(StringResolver.kz(564797261), StringResolver.kz(564796579))
        dictTranslations.Add(StringResolver.kz(564796606), StringResolver.kz(564796556))
        dictTranslations.Add(StringResolver.kz(564796659), StringResolver.kz(564796609))
        dictTranslations.Add(StringResolver.kz(564796449), StringResolver.kz(564796471))
        dictTranslations.Add(StringResolver.kz(564796416), StringResolver.kz(564796438))
        dictTranslations.Add(StringResolver.kz(564796518), StringResolver.kz(564796532))
        dictTranslations.Add(StringResolver.kz(564796499), StringResolver.kz(564796833))

        ' Read through ConnectionStringFactory.ReadIniValue with the same file and section
        ' arguments that SendMail uses for its SMTP settings.
        sDateFormat = ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564796850), StringResolver.kz(564796803))
    End Sub

    ''' <summary>
    ''' Reads the template file, makes sure translations and the record row are loaded, and splices
    ''' in up to two include files from sBasePath. It then resolves each placeholder token and
    ''' replaces it in the text. A missing template shows a message and returns an empty string.
    ''' Each value comes from the first matching branch below, so the order of the tests decides the
    ''' source when a name could match several.
    ''' </summary>
    Private Function MergeTemplateFile(ByVal lId As Long, ByVal sTemplateFile As String) As String
        Dim sText As String = String.Empty
        Dim sFile As String
        Dim sValue As String = String.Empty

        If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564796817))
        If dictTranslations.Count = 0 Then LoadTranslations()

        sFile = sTemplateFile

        Dim sSQL As String
        Dim sInclude As String
        Dim sPattern As String
        Dim oRegex As Regex
        Dim oMatches As MatchCollection
        Dim sName As String
        Dim bSuppressErrors As Boolean

        If Not File.Exists(sFile) Then
            MsgBox(StringResolver.kz(564796903) & sFile & StringResolver.kz(564796916))
        Else
            sText = File.ReadAllText(sFile)
            If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564796878))

            ' Loaded once per instance: with lRecordId > 0 the query is keyed by the record id
            ' through Str, otherwise by lFallbackId. Str puts a leading space before positive
            ' numbers, e.g. 42 becomes " 42", which the query text must accept.
            If dictPlaceholders.Count = 0 Then
                Try
                    If lRecordId > 0 Then
                        sSQL = StringResolver.kz(564796735) & Str(lRecordId)
                    Else
                        sSQL = StringResolver.kz(564796781)
                        sSQL = sSQL & StringResolver.kz(564796111) & lFallbackId.ToString
                    End If
                    LoadPlaceholderValues(sSQL)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, StringResolver.kz(564796318))
                End Try
            End If

            ' Each include marker is matched case-insensitively, and its file is read only when
            ' the marker is present. A missing include file leaves the marker in the text after a
            ' message. Regex.Replace substitutes every occurrence of the marker with the whole
            ' file.
            If Regex.Match(sText, StringResolver.kz(564796397), RegexOptions.IgnoreCase).Success Then
                sInclude = sBasePath & StringResolver.kz(564796412)
                If Not File.Exists(sInclude) Then
                    MsgBox(StringResolver.kz(564796381) & sInclude & StringResolver.kz(564796916))
                Else
                    sInclude = File.ReadAllText(sInclude)
                    sText = Regex.Replace(sText, StringResolver.kz(564796397), sInclude, RegexOptions.IgnoreCase)
                End If
            End If

            ' Works like the first include with its own marker and file. Because it runs
            ' afterwards, a second-include marker brought in by the first include is expanded here
            ' too.
            If Regex.Match(sText, StringResolver.kz(564796219), RegexOptions.IgnoreCase).Success Then
                sInclude = sBasePath & StringResolver.kz(564796170)
                If Not File.Exists(sInclude) Then
                    MsgBox(StringResolver.kz(564796267) & sInclude & StringResolver.kz(564796916))
                Else
                    sInclude = File.ReadAllText(sInclude)
                    sText = Regex.Replace(sText, StringResolver.kz(564796219), sInclude, RegexOptions.IgnoreCase)
                End If
            End If

            ' Tokens are collected once, after both includes are spliced in, so placeholders
            ' inside included files are resolved as well.
            sPattern = StringResolver.kz(564796225)
            oRegex = New Regex(sPattern, RegexOptions.IgnoreCase)
            oMatches = oRegex.Matches(sText)
            bSuppressErrors = False

            If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564796241))

            If oMatches.Count > 0 Then
                For Each oMatch As Match In oMatches
                    ' Drops the first and last character of the match, e.g. a 7-character token
                    ' gives a 5-character name, so the pattern must match exactly one delimiter
                    ' character on each side.
                    sName = oMatch.Value.Substring(1, oMatch.Value.Length - 2)
                    sValue = String.Empty

                    If sName = StringResolver.kz(564795566) Then sName = StringResolver.kz(564795566)

                    ' Branches are tried in order and the first match wins. Most families load
                    ' their cache on first use and then look the name up, which leaves Nothing
                    ' when the key is absent.
                    Try
                        If sName = StringResolver.kz(564795577) Then
                            sValue = sAccountText1
                        ElseIf sName = StringResolver.kz(564795529) Or sName = StringResolver.kz(564795618) Then
                            sValue = sAccountText2
                        ElseIf sName = StringResolver.kz(564795634) Then
                            sValue = sAccountText3
                        ElseIf sName = StringResolver.kz(564795588) Or sName = StringResolver.kz(564795614) Then
                            sValue = sAccountText4
                        ElseIf sName.IndexOf(StringResolver.kz(564802289)) > 0 Or sName = StringResolver.kz(564795439) Or sName = StringResolver.kz(564795394) Then
                            sValue = StringResolver.kz(564795406) & sName & StringResolver.kz(564795414)
                        ElseIf sName.Length >= 3 AndAlso sName.Substring(0, 3) = StringResolver.kz(564795422) Then
                            If Not bExtraFieldsLoaded Then
                                LoadExtraFields(lRecordId)
                                bExtraFieldsLoaded = True
                            End If
                            ' The number after the 3-character prefix is 1-based, e.g. suffix 5
                            ' reads index 4. A non-numeric suffix makes CInt throw, and the Catch
                            ' below turns that into an empty value and a prompt.
                            sValue = sExtraFields(CInt(sName.Substring(3)) - 1)
                        ElseIf sName.Length >= 4 AndAlso sName.Substring(0, 4) = StringResolver.kz(564795492) Then
                            ' The number after the 4-character prefix goes straight to
                            ' ReadNumberedField, with one query per token and no caching.
                            sValue = ReadNumberedField(lRecordId, CInt(sName.Substring(4)))
                        ElseIf (sName.Length >= 5 AndAlso sName.Substring(0, 5) = StringResolver.kz(564795507)) Or (sName.Length >= 7 AndAlso sName.Substring(0, 7) = StringResolver.kz(564795519)) Then
                            If dictPrimaryFields.Count = 0 Then LoadPrimaryFields(lRecordId)
                            dictPrimaryFields.TryGetValue(sName, sValue)
                        ElseIf sName.Length >= 3 AndAlso (sName.Substring(0, 3) = StringResolver.kz(564795465) Or sName = StringResolver.kz(564795479)) Then
                            If dictSecondaryFields.Count = 0 Then LoadSecondaryFields(lRecordId)
                            dictSecondaryFields.TryGetValue(sName, sValue)
                        ElseIf sName.Length >= 7 AndAlso sName.Substring(0, 7) = StringResolver.kz(564795814) Then
                            If dictAmountFields.Count = 0 Then LoadAmountFields(lRecordId)
                            dictAmountFields.TryGetValue(sName, sValue)
                        ElseIf sName.Length >= 4 AndAlso sName.Substring(0, 4) = StringResolver.kz(564795824) Then
                            If dictPositionFields.Count = 0 Then LoadPositionFields(lRecordId)
                            dictPositionFields.TryGetValue(sName, sValue)
                        ElseIf (sName.Length >= 7 AndAlso (sName.Substring(0, 7) = StringResolver.kz(564795839) Or sName.Substring(0, 7) = StringResolver.kz(564795785))) And lRecordId > 0 Then
                            If dictLinkedFields.Count = 0 Then LoadLinkedFields(lRecordId)
                            dictLinkedFields.TryGetValue(sName, sValue)
                        ElseIf sName = StringResolver.kz(564795803) Or sName = StringResolver.kz(564795884) Or sName = StringResolver.kz(564795844) Or sName = StringResolver.kz(564795857) Or sName = StringResolver.kz(564795869) Or sName = StringResolver.kz(564795699) Then
                            If dictSummaryFields.Count = 0 Then LoadSummaryFields(lRecordId)
                            dictSummaryFields.TryGetValue(sName, sValue)
                        ElseIf sName.IndexOf(StringResolver.kz(564795709)) >= 0 Or sName = StringResolver.kz(564795653) Or sName = StringResolver.kz(564795744) Or sName = StringResolver.kz(564795767) Then
                            sValue = ComputePlaceholder(lRecordId, sName)
                        ElseIf sName.IndexOf(StringResolver.kz(564795716)) >= 0 Then
                            sValue = LookupFieldValue(lRecordId, sName)
                        Else
                            ' Fallback lookup: the record row's column of the same name. A missing
                            ' column leaves sValue Nothing, which becomes an empty value below.
                            dictPlaceholders.TryGetValue(sName, sValue)
                            If Len(sValue) > 0 Then
                                ' For nine fixed names, the raw value is replaced by its display
                                ' text, keyed by name, separator and value. A value with no entry
                                ' makes the indexer throw, so the token becomes empty and the user
                                ' is prompted.
                                If sName = StringResolver.kz(564795724) Or sName = StringResolver.kz(564795043) Or sName = StringResolver.kz(564795057) Or sName = StringResolver.kz(564795009) Or sName = StringResolver.kz(564795031) Or sName = StringResolver.kz(564795111) Or sName = StringResolver.kz(564795133) Or sName = StringResolver.kz(564795093) Or sName = StringResolver.kz(564794931) Then
                                    ' Names starting with an 8-character prefix are looked up
                                    ' without it, so prefixed and unprefixed names share
                                    ' translation entries.
                                    If Left(sName, 8) = StringResolver.kz(564794882) Then sName = sName.Substring(8)
                                    sValue = dictTranslations(sName & StringResolver.kz(564794893) & sValue)
                                    ' When this name translates to the display text of the last
                                    ' pair added in LoadTranslations, the value is taken from
                                    ' another record column instead.
                                    If sName = StringResolver.kz(564794931) And sValue = StringResolver.kz(564796833) Then
                                        dictPlaceholders.TryGetValue(StringResolver.kz(564794901), sValue)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Any failure while resolving one token yields an empty value. Answering
                        ' No to the Yes/No prompt sets bSuppressErrors, so later failures in this
                        ' same call stay silent. The flag is local, so the next call prompts
                        ' again.
                        sValue = String.Empty
                        If Not bSuppressErrors Then
                            If MsgBox(StringResolver.kz(564795406) & sName & StringResolver.kz(564794976), MsgBoxStyle.YesNo, StringResolver.kz(564794975)) = MsgBoxResult.No Then
                                bSuppressErrors = True
                            End If
                        End If
                    End Try

                    ' TryGetValue sets the value to Nothing when the key is absent. Normalising
                    ' here keeps Replace from receiving Nothing.
                    If sValue Is Nothing Then sValue = String.Empty
                    ' String.Replace substitutes every occurrence of the token, so a token
                    ' repeated in the template is resolved on its first match. Later matches of it
                    ' recompute the value and find nothing left to replace.
                    sText = sText.Replace(oMatch.Value, sValue)
                Next
            End If

            If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564795309))
            ' Closes the shared reader left by earlier calls, not one opened in this method.
            dc.Close()
        End If

        Return sText
    End Function

    ''' <summary>
    ''' Turns one record row into name/value pairs. Decimal columns use a StringResolver.kz number
    ''' format, Date columns use sDateFormat, other columns use ToString, and nulls become empty.
    ''' There is no Try, so any query error propagates to the caller's per-token Catch. Add throws
    ''' if the query returns two columns with the same name.
    ''' </summary>
    Private Function LoadPrimaryFields(ByVal lId As Long) As Boolean
        Dim sSQL As String = StringResolver.kz(564795269) & lId.ToString
        Dim oReader As Odbc.OdbcDataReader
        Dim iFields As Integer
        Dim decValue As Decimal
        Dim dtValue As Date
        Dim sValue As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            iFields = oReader.FieldCount
            For i As Integer = 0 To iFields - 1
                If Not IsDBNull(oReader.GetValue(i)) Then
                    If oReader.GetFieldType(i) Is GetType(Decimal) Then
                        decValue = CDec(oReader.GetValue(i))
                        sValue = decValue.ToString(StringResolver.kz(564794753))
                    ElseIf oReader.GetFieldType(i) Is GetType(Date) Then
                        dtValue = CDate(oReader.GetValue(i))
                        sValue = dtValue.ToString(sDateFormat)
                    Else
                        sValue = oReader.GetValue(i).ToString
                    End If
                Else
                    sValue = String.Empty
                End If
                dictPrimaryFields.Add(oReader.GetName(i), sValue)
            Next
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Same conversion as LoadPrimaryFields, for its own query. The caches are separate, so a
    ''' column name shared by the two queries does not collide.
    ''' </summary>
    Private Function LoadSecondaryFields(ByVal lId As Long) As Boolean
        Dim sSQL As String = StringResolver.kz(564794775) & lId.ToString
        Dim oReader As Odbc.OdbcDataReader
        Dim iFields As Integer
        Dim decValue As Decimal
        Dim dtValue As Date
        Dim sValue As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            iFields = oReader.FieldCount
            For i As Integer = 0 To iFields - 1
                If Not IsDBNull(oReader.GetValue(i)) Then
                    If oReader.GetFieldType(i) Is GetType(Decimal) Then
                        decValue = CDec(oReader.GetValue(i))
                        sValue = decValue.ToString(StringResolver.kz(564794753))
                    ElseIf oReader.GetFieldType(i) Is GetType(Date) Then
                        dtValue = CDate(oReader.GetValue(i))
                        sValue = dtValue.ToString(sDateFormat)
                    Else
                        sValue = oReader.GetValue(i).ToString
                    End If
                Else
                    sValue = String.Empty
                End If
                dictSecondaryFields.Add(oReader.GetName(i), sValue)
            Next
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Reads every row: column 1 is an amount and column 0 a category. Five categories map to fixed
    ''' keys, and any other category maps to a sixth. The indexer assignment overwrites rather than
    ''' throws, so when two rows map to one key the later row's amount wins. Rows with a null amount
    ''' or a null category add nothing.
    ''' </summary>
    Private Function LoadAmountFields(ByVal lId As Long) As Boolean
        Dim sSQL As String = StringResolver.kz(564794198) & lId.ToString
        Dim oReader As Odbc.OdbcDataReader
        Dim decValue As Decimal
        Dim sValue As String
        Dim sKey As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            While oReader.Read
                If Not IsDBNull(oReader.GetValue(1)) Then
                    decValue = CDec(oReader.GetValue(1))
                    sValue = decValue.ToString(StringResolver.kz(564794753))

                    If Not IsDBNull(oReader.GetValue(0)) Then
                        Select Case oReader.GetValue(0)
                            Case StringResolver.kz(564793497)
                                sKey = StringResolver.kz(564793575)
                            Case StringResolver.kz(564793591)
                                sKey = StringResolver.kz(564793540)
                            Case StringResolver.kz(564793556)
                                sKey = StringResolver.kz(564793383)
                            Case StringResolver.kz(564793399)
                                sKey = StringResolver.kz(564793344)
                            Case StringResolver.kz(564793360)
                                sKey = StringResolver.kz(564793451)
                            Case Else
                                sKey = StringResolver.kz(564793467)
                        End Select
                        dictAmountFields(sKey) = sValue
                    End If
                End If
            End While
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Flattens a multi-row result into keys made of column name plus 1-based row number, e.g. a
    ''' column in the third row gets that name followed by 3. Non-null values are first converted
    ''' with CStr. One column has three values mapped to other texts, one is kept as read, one is
    ''' replaced through LookupValue, and the remaining Decimal columns get the number format.
    ''' </summary>
    Private Function LoadPositionFields(ByVal lId As Long) As Boolean
        Dim sSQL As String
        Dim oReader As Odbc.OdbcDataReader
        Dim sValue As String
        Dim decValue As Decimal
        Dim lRow As Long = 0

        ' The record id sits between two StringResolver.kz parts. The row order this query returns
        ' fixes which number each row gets.
        sSQL = StringResolver.kz(564793411) & lId.ToString & StringResolver.kz(564793694)

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            While oReader.Read
                lRow += 1
                For i As Integer = 0 To oReader.FieldCount - 1
                    sValue = String.Empty
                    If Not IsDBNull(oReader.GetValue(i)) Then
                        sValue = CStr(oReader.GetValue(i))
                        Select Case oReader.GetName(i)
                            Case StringResolver.kz(564793016)
                                Select Case sValue
                                    ' Values other than the three listed keep their raw text.
                                    Case StringResolver.kz(564802867)
                                        sValue = StringResolver.kz(564793072)
                                    Case StringResolver.kz(564793056)
                                        sValue = StringResolver.kz(564793027)
                                    Case StringResolver.kz(564793064)
                                        sValue = StringResolver.kz(564793047)
                                End Select
                            Case StringResolver.kz(564792970)
                            ' The empty Case keeps this column as read, bypassing the decimal
                            ' formatting in Case Else.
                            Case StringResolver.kz(564792983)
                                ' LookupValue swallows its own errors, so an unknown key just
                                ' gives an empty value here.
                                sValue = LookupValue(StringResolver.kz(564792870), sValue)
                            Case Else
                                If oReader.GetFieldType(i) Is GetType(Decimal) Then
                                    decValue = CDec(oReader.GetValue(i))
                                    sValue = decValue.ToString(StringResolver.kz(564794753))
                                End If
                        End Select
                    End If
                    ' Add throws on a repeated key. A column name ending in a digit can cause one:
                    ' column "A1" in row 1 and column "A" in row 11 both give "A11".
                    dictPositionFields.Add(oReader.GetName(i) & lRow.ToString, sValue)
                Next
            End While
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Same single-row conversion as LoadPrimaryFields, for the linked query. It is reached only
    ''' when lRecordId &gt; 0.
    ''' </summary>
    Private Function LoadLinkedFields(ByVal lId As Long) As Boolean
        Dim sSQL As String = StringResolver.kz(564792885) & lId.ToString
        Dim oReader As Odbc.OdbcDataReader
        Dim iFields As Integer
        Dim decValue As Decimal
        Dim dtValue As Date
        Dim sValue As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            iFields = oReader.FieldCount
            For i As Integer = 0 To iFields - 1
                If Not IsDBNull(oReader.GetValue(i)) Then
                    If oReader.GetFieldType(i) Is GetType(Decimal) Then
                        decValue = CDec(oReader.GetValue(i))
                        sValue = decValue.ToString(StringResolver.kz(564794753))
                    ElseIf oReader.GetFieldType(i) Is GetType(Date) Then
                        dtValue = CDate(oReader.GetValue(i))
                        sValue = dtValue.ToString(sDateFormat)
                    Else
                        sValue = oReader.GetValue(i).ToString
                    End If
                Else
                    sValue = String.Empty
                End If
                dictLinkedFields.Add(oReader.GetName(i), sValue)
            Next
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Runs one query chosen by the exact placeholder name and keyed by lId, and returns the first
    ''' column of the first row as text. A null, no row or an unlisted name gives an empty string.
    ''' Nothing is cached, and query errors propagate to the caller's per-token Catch.
    ''' </summary>
    Private Function ComputePlaceholder(ByVal lId As Long, ByVal sName As String) As String
        Dim iType As Integer
        Dim sSQL As String = String.Empty
        Dim oReader As Odbc.OdbcDataReader
        Dim sResult As String = String.Empty

        Select Case sName
            Case StringResolver.kz(564793247)
                sSQL = StringResolver.kz(564792334) & lId.ToString & StringResolver.kz(564792734) & lId.ToString & StringResolver.kz(564792781)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            ' Two names share one query whose rows carry a type (column 0), a flag (column 1) and
            ' three text parts (columns 2..4). The first row gives a lead text chosen by name, by
            ' whether the type is 2, and by whether the flag equals a fixed string, followed by
            ' the parts joined with a separator.
            Case StringResolver.kz(564793324), StringResolver.kz(564793340)
                sSQL = StringResolver.kz(564791973) & lId.ToString & StringResolver.kz(564791834)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    ' A null type leaves iType at 0, which counts as not 2, so a second row is
                    ' still read.
                    If Not IsDBNull(oReader.GetValue(0)) Then iType = CInt(oReader.GetValue(0))

                    If sName = StringResolver.kz(564793340) Then
                        If iType = 2 Then
                            If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                sResult &= StringResolver.kz(564791881)
                            Else
                                sResult &= StringResolver.kz(564792231)
                            End If
                        Else
                            If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                sResult &= StringResolver.kz(564792253)
                            Else
                                sResult &= StringResolver.kz(564792204)
                            End If
                        End If
                        If Not IsDBNull(oReader.GetValue(2)) Then sResult &= oReader.GetValue(2) & StringResolver.kz(564802289)
                        ' Column 3 is added only when a member, read by name through CallByName,
                        ' returns more than 0 for it.
                        If Not IsDBNull(oReader.GetValue(3)) AndAlso CallByName(oReader.GetValue(3), StringResolver.kz(564792223), CallType.Get) > 0 Then sResult &= oReader.GetValue(3) & StringResolver.kz(564802289)
                        If Not IsDBNull(oReader.GetValue(4)) Then sResult &= oReader.GetValue(4)
                    Else
                        If iType = 2 Then
                            If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                sResult &= StringResolver.kz(564792296)
                            Else
                                sResult &= StringResolver.kz(564792262)
                            End If
                        Else
                            If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                sResult &= StringResolver.kz(564792281)
                            Else
                                sResult &= StringResolver.kz(564792104)
                            End If
                        End If
                        ' For the other name, column 2 is never used, and column 3 is title-cased
                        ' with the current culture on the first row but upper-cased on the second
                        ' row below.
                        If Not IsDBNull(oReader.GetValue(3)) AndAlso oReader.GetValue(3).ToString.Length > 0 Then sResult = sResult & System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(oReader.GetValue(3).ToString) & StringResolver.kz(564802289)
                        If Not IsDBNull(oReader.GetValue(4)) Then sResult &= oReader.GetValue(4)
                    End If

                    ' Only types other than 2 read a second row, and types 3 and 5 insert an extra
                    ' StringResolver.kz string before it. The second row always uses the lead
                    ' texts of the non-type-2 case, and iType still comes from the first row.
                    If Not (iType = 2) Then
                        If oReader.Read() Then
                            If iType = 3 Or iType = 5 Then sResult &= StringResolver.kz(564792116)
                            If sName = StringResolver.kz(564793340) Then
                                If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                    sResult &= StringResolver.kz(564792253)
                                Else
                                    sResult &= StringResolver.kz(564792204)
                                End If
                                If Not IsDBNull(oReader.GetValue(2)) Then sResult &= oReader.GetValue(2) & StringResolver.kz(564802289)
                                If Not IsDBNull(oReader.GetValue(3)) AndAlso CallByName(oReader.GetValue(3), StringResolver.kz(564792223), CallType.Get) > 0 Then sResult &= oReader.GetValue(3) & StringResolver.kz(564802289)
                                If Not IsDBNull(oReader.GetValue(4)) Then sResult &= oReader.GetValue(4)
                            Else
                                If Not IsDBNull(oReader.GetValue(1)) AndAlso oReader.GetValue(1) = StringResolver.kz(564791873) Then
                                    sResult &= StringResolver.kz(564792281)
                                Else
                                    sResult &= StringResolver.kz(564792104)
                                End If
                                If Not IsDBNull(oReader.GetValue(3)) AndAlso oReader.GetValue(3).ToString.Length > 0 Then sResult = sResult & oReader.GetValue(3).ToString.ToUpper & StringResolver.kz(564802289)
                                If Not IsDBNull(oReader.GetValue(4)) Then sResult &= oReader.GetValue(4)
                            End If
                        End If
                    End If
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564793292), StringResolver.kz(564793310), StringResolver.kz(564793128), StringResolver.kz(564793146), StringResolver.kz(564793092), StringResolver.kz(564793110), StringResolver.kz(564793184), StringResolver.kz(564793205)
                ' Eight names share one query template. The name without its last character is
                ' inserted into the SQL, so names differing only in that final character query the
                ' same term.
                sSQL = StringResolver.kz(564792067) & sName.Substring(0, sName.Length - 1) & StringResolver.kz(564792077) & lId.ToString & StringResolver.kz(564791427)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564793166), StringResolver.kz(564793183), StringResolver.kz(564792492), StringResolver.kz(564792509), StringResolver.kz(564792466), StringResolver.kz(564792547)
                ' Drops the last character the same way, then removes one StringResolver.kz
                ' substring from the whole SQL text before running it.
                sSQL = StringResolver.kz(564792067) & sName.Substring(0, sName.Length - 1) & StringResolver.kz(564791363) & lId.ToString
                sSQL = sSQL.Replace(StringResolver.kz(564791682), String.Empty)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564792560)
                sSQL = StringResolver.kz(564791688) & lId.ToString
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564792513)
                sSQL = StringResolver.kz(564791757) & lId.ToString
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564792529)
                sSQL = StringResolver.kz(564791578) & lId.ToString
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564792358), StringResolver.kz(564792378)
                ' The digit is the 12th character of the name (index 11), so both names must be at
                ' least 12 characters long with a digit there; e.g. a 2 at that position puts 2
                ' into the query.
                Dim iNo As Integer = CInt(sName.Substring(11, 1))
                sSQL = StringResolver.kz(564790951) & iNo.ToString & StringResolver.kz(564790937) & lId.ToString
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564795653)
                sSQL = StringResolver.kz(564791024) & lId.ToString
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    ' This value is converted to Decimal and number-formatted like the cached
                    ' loaders, unlike the other cases, which return raw text.
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CDec(oReader.GetValue(0)).ToString(StringResolver.kz(564794753))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564795744)
                sSQL = StringResolver.kz(564790806) & lId.ToString & StringResolver.kz(564791263)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()

            Case StringResolver.kz(564795767)
                sSQL = StringResolver.kz(564791051) & lId.ToString & StringResolver.kz(564790385)
                Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
                oReader = oCmd.ExecuteReader()
                If oReader.HasRows Then
                    oReader.Read()
                    If Not IsDBNull(oReader.GetValue(0)) Then sResult = CStr(oReader.GetValue(0))
                End If
                oReader.Close()
                oCmd.Dispose()
        End Select

        Return sResult
    End Function

    ''' <summary>
    ''' Splits the name at its first separator into a table part and a field part, and reads column
    ''' 0 of one row for that field. When the index mark occurs in the name, the character before
    ''' the last must be a digit or CInt throws, and the field also loses the name's last three
    ''' characters. For example, a 12-character name with a 3-character table gives a field of
    ''' characters 4 to 8. There is no Try here.
    ''' </summary>
    Private Function LookupFieldValue(ByVal lId As Long, ByVal sName As String) As String
        Dim sSQL As String = String.Empty
        Dim oReader As Odbc.OdbcDataReader
        Dim sResult As String = String.Empty
        Dim iSeparator As Integer = sName.IndexOf(StringResolver.kz(564795716))
        Dim iIndexMark As Integer = sName.IndexOf(StringResolver.kz(564790362))
        Dim sTable As String
        Dim iIndex As Integer
        Dim sField As String
        Dim sFound As String = String.Empty

        sTable = sName.Substring(0, iSeparator)
        If iIndexMark > -1 Then
            iIndex = CInt(sName.Substring(sName.Length - 2, 1))
            sField = sName.Substring(iSeparator + 1, sName.Length - sTable.Length - 4)
        Else
            iIndex = 1
            sField = sName.Substring(iSeparator + 1)
        End If

        sSQL = StringResolver.kz(564790690) & sTable & StringResolver.kz(564790678) & Replace(sField, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564801422)
        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()
        If oReader.HasRows Then
            If Not IsDBNull(oReader.GetValue(0)) Then sFound = CStr(oReader.GetValue(0))
        End If
        oReader.Close()

        oCmd.Dispose()
        Return sFound
    End Function

    ''' <summary>
    ''' Same single-row conversion as the other loaders, with the id used twice in its query.
    ''' </summary>
    Private Function LoadSummaryFields(ByVal lId As Long) As Boolean
        Dim sSQL As String = StringResolver.kz(564790561) & lId.ToString & StringResolver.kz(564789895) & lId.ToString & StringResolver.kz(564789976)
        Dim oReader As Odbc.OdbcDataReader
        Dim iFields As Integer
        Dim decValue As Decimal
        Dim dtValue As Date
        Dim sValue As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            iFields = oReader.FieldCount
            For i As Integer = 0 To iFields - 1
                If Not IsDBNull(oReader.GetValue(i)) Then
                    If oReader.GetFieldType(i) Is GetType(Decimal) Then
                        decValue = CDec(oReader.GetValue(i))
                        sValue = decValue.ToString(StringResolver.kz(564794753))
                    ElseIf oReader.GetFieldType(i) Is GetType(Date) Then
                        dtValue = CDate(oReader.GetValue(i))
                        sValue = dtValue.ToString(sDateFormat)
                    Else
                        sValue = oReader.GetValue(i).ToString
                    End If
                Else
                    sValue = String.Empty
                End If
                dictSummaryFields.Add(oReader.GetName(i), sValue)
            Next
        End If

        oReader.Close()
        oCmd.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Same single-row conversion into dictPlaceholders, for the SQL the caller built. Debug lines
    ''' bracket the read when My.Settings.debug is set. A query with no row leaves the cache empty,
    ''' so both merge methods run it again on their next call.
    ''' </summary>
    Private Function LoadPlaceholderValues(ByVal sSQL As String) As Boolean
        Dim oReader As Odbc.OdbcDataReader
        Dim iFields As Integer
        Dim decValue As Decimal
        Dim dtValue As Date
        Dim sValue As String

        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564789792))

        If oReader.HasRows Then
            iFields = oReader.FieldCount
            For i As Integer = 0 To iFields - 1
                If Not IsDBNull(oReader.GetValue(i)) Then
                    If oReader.GetFieldType(i) Is GetType(Decimal) Then
                        decValue = CDec(oReader.GetValue(i))
                        sValue = decValue.ToString(StringResolver.kz(564794753))
                    ElseIf oReader.GetFieldType(i) Is GetType(Date) Then
                        dtValue = CDate(oReader.GetValue(i))
                        sValue = dtValue.ToString(sDateFormat)
                    Else
                        sValue = oReader.GetValue(i).ToString
                    End If
                Else
                    sValue = String.Empty
                End If
                dictPlaceholders.Add(oReader.GetName(i), sValue)
            Next
        End If

        oReader.Close()
        oCmd.Dispose()

        If My.Settings.debug Then File.AppendAllText(sDebugFileName, DateTime.Now.ToString & StringResolver.kz(564789773))
        Return True
    End Function

    ''' <summary>
    ''' Resolves tokens inside a short string such as a subject, an address or a path. It uses the
    ''' same token pattern and cache rules as MergeTemplateFile but reads no include files and has
    ''' fewer branches. Linked fields match only one prefix, summary fields only two names, and
    ''' names with the LookupFieldValue separator fall through to the record-row lookup.
    ''' </summary>
    Private Function ReplacePlaceholders(ByVal sText As String) As String
        Dim sValue As String = String.Empty

        If dictTranslations.Count = 0 Then LoadTranslations()

        Dim sSQL As String
        Dim sPattern As String
        Dim oRegex As Regex
        Dim oMatches As MatchCollection
        Dim sName As String
        Dim bSuppressErrors As Boolean

        ' Same once-per-instance load as in MergeTemplateFile. Whichever method runs first fills
        ' the cache for both.
        If dictPlaceholders.Count = 0 Then
            Try
                If lRecordId > 0 Then
                    sSQL = StringResolver.kz(564796735) & Str(lRecordId)
                Else
                    sSQL = StringResolver.kz(564796781)
                    sSQL = sSQL & StringResolver.kz(564796111) & lFallbackId.ToString
                End If
                LoadPlaceholderValues(sSQL)
            Catch ex As Exception
                MessageBox.Show(ex.Message, StringResolver.kz(564789825))
            End Try
        End If

        sPattern = StringResolver.kz(564796225)
        oRegex = New Regex(sPattern, RegexOptions.IgnoreCase)
        oMatches = oRegex.Matches(sText)
        bSuppressErrors = False

        If oMatches.Count > 0 Then
            For Each oMatch As Match In oMatches
                sName = oMatch.Value.Substring(1, oMatch.Value.Length - 2)
                sValue = String.Empty

                Try
                    If sName = StringResolver.kz(564795577) Then
                        sValue = sAccountText1
                    ElseIf sName = StringResolver.kz(564795529) Or sName = StringResolver.kz(564795618) Then
                        sValue = sAccountText2
                    ElseIf sName = StringResolver.kz(564795634) Then
                        sValue = sAccountText3
                    ElseIf sName = StringResolver.kz(564795588) Or sName = StringResolver.kz(564795614) Then
                        sValue = sAccountText4
                    ElseIf sName.IndexOf(StringResolver.kz(564802289)) > 0 Or sName = StringResolver.kz(564795439) Or sName = StringResolver.kz(564795394) Then
                        sValue = StringResolver.kz(564795406) & sName & StringResolver.kz(564795414)
                    ElseIf sName.Length >= 3 AndAlso sName.Substring(0, 3) = StringResolver.kz(564795422) Then
                        If Not bExtraFieldsLoaded Then
                            LoadExtraFields(lRecordId)
                            bExtraFieldsLoaded = True
                        End If
                        sValue = sExtraFields(CInt(sName.Substring(3)) - 1)
                    ElseIf sName.Length >= 4 AndAlso sName.Substring(0, 4) = StringResolver.kz(564795492) Then
                        sValue = ReadNumberedField(lRecordId, CInt(sName.Substring(4)))
                    ElseIf (sName.Length >= 5 AndAlso sName.Substring(0, 5) = StringResolver.kz(564795507)) Or (sName.Length >= 7 AndAlso sName.Substring(0, 7) = StringResolver.kz(564795519)) Then
                        If dictPrimaryFields.Count = 0 Then LoadPrimaryFields(lRecordId)
                        dictPrimaryFields.TryGetValue(sName, sValue)
                    ElseIf sName.Length >= 3 AndAlso (sName.Substring(0, 3) = StringResolver.kz(564795465) Or sName = StringResolver.kz(564795479)) Then
                        If dictSecondaryFields.Count = 0 Then LoadSecondaryFields(lRecordId)
                        dictSecondaryFields.TryGetValue(sName, sValue)
                    ElseIf sName.Length >= 7 AndAlso sName.Substring(0, 7) = StringResolver.kz(564795814) Then
                        If dictAmountFields.Count = 0 Then LoadAmountFields(lRecordId)
                        dictAmountFields.TryGetValue(sName, sValue)
                    ElseIf sName.Length >= 4 AndAlso sName.Substring(0, 4) = StringResolver.kz(564795824) Then
                        If dictPositionFields.Count = 0 Then LoadPositionFields(lRecordId)
                        dictPositionFields.TryGetValue(sName, sValue)
                    ElseIf (sName.Length >= 7 AndAlso sName.Substring(0, 7) = StringResolver.kz(564795839)) And lRecordId > 0 Then
                        If dictLinkedFields.Count = 0 Then LoadLinkedFields(lRecordId)
                        dictLinkedFields.TryGetValue(sName, sValue)
                    ElseIf sName = StringResolver.kz(564795803) Or sName = StringResolver.kz(564795884) Then
                        If dictSummaryFields.Count = 0 Then LoadSummaryFields(lRecordId)
                        dictSummaryFields.TryGetValue(sName, sValue)
                    ElseIf sName.IndexOf(StringResolver.kz(564795709)) >= 0 Or sName = StringResolver.kz(564795653) Or sName = StringResolver.kz(564795744) Or sName = StringResolver.kz(564795767) Then
                        sValue = ComputePlaceholder(lRecordId, sName)
                    Else
                        dictPlaceholders.TryGetValue(sName, sValue)
                        If Len(sValue) > 0 Then
                            If sName = StringResolver.kz(564795724) Or sName = StringResolver.kz(564795043) Or sName = StringResolver.kz(564795057) Or sName = StringResolver.kz(564795009) Or sName = StringResolver.kz(564795031) Or sName = StringResolver.kz(564795111) Or sName = StringResolver.kz(564795133) Or sName = StringResolver.kz(564795093) Or sName = StringResolver.kz(564794931) Then
                                If Left(sName, 8) = StringResolver.kz(564794882) Then sName = sName.Substring(8)
                                sValue = dictTranslations(sName & StringResolver.kz(564794893) & sValue)
                                If sName = StringResolver.kz(564794931) And sValue = StringResolver.kz(564796833) Then
                                    dictPlaceholders.TryGetValue(StringResolver.kz(564794901), sValue)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Errors become empty values. The suppress flag lasts only for this call, so
                    ' in LoadMessage the subject, each address and each path can each raise its
                    ' own prompt.
                    sValue = String.Empty
                    If Not bSuppressErrors Then
                        If MsgBox(StringResolver.kz(564795406) & sName & StringResolver.kz(564794976), MsgBoxStyle.YesNo, StringResolver.kz(564794975)) = MsgBoxResult.No Then
                            bSuppressErrors = True
                        End If
                    End If
                End Try

                If sValue Is Nothing Then sValue = String.Empty
                sText = sText.Replace(oMatch.Value, sValue)
            Next
        End If

        Return sText
    End Function

    ''' <summary>
    ''' Builds two parallel copies of Content: a System.Net.Mail message, taken from Content.Message
    ''' or generated by the HTML editor, and a MimeMessage. SMTP settings come from the job's
    ''' database row or from the settings file. When every precondition holds, it records the
    ''' message with status 2 and sends through MailKit only for one StringResolver.kz command. It
    ''' then sets status 1 or -1, and for other commands hands the message to a viewer, the interop
    ''' class or SendViaOutlook.
    ''' </summary>
    Public Function SendMail(ByVal sCommand As String) As Boolean
        Dim iPort As Integer
        Dim bAuth As Boolean
        Dim sUser As String = String.Empty
        Dim sPassword As String = String.Empty
        Dim bSuccess As Boolean = True
        Dim sHost As String = String.Empty
        Dim oMail As System.Net.Mail.MailMessage
        Dim oMime As MimeMessage
        Dim oBuilder As BodyBuilder
        Dim bData As Byte()
        Dim oTextView As System.Net.Mail.AlternateView
        Dim oHtmlView As System.Net.Mail.AlternateView

        ' Runs only when no System.Net message exists yet. A detached editor control is configured
        ' in code, given Content.HtmlBody after the other properties, and asked for a message with
        ' local images embedded.
        If Content.Message Is Nothing Then
            Dim oEditor As New WinFormHtmlEditor
            oEditor.AutoValidate = AutoValidate.EnablePreventFocusChange
            oEditor.BackgroundImagePath = String.Empty
            oEditor.BaseUrl = String.Empty
            oEditor.BodyColor = Color.FromArgb(255, 255, 255)
            oEditor.BodyCSSClassName = Nothing
            oEditor.BodyHtml = String.Empty
            oEditor.BodyStyle = String.Empty
            oEditor.BorderStyle = BorderStyle.FixedSingle
            oEditor.Charset = StringResolver.kz(564805466)
            oEditor.DefaultForeColor = Color.Black
            oEditor.DocumentCSSFilePath = String.Empty
            oEditor.DocumentHtml = oEditor.DocumentTitle = String.Empty
            oEditor.EditorContextMenuStrip = Nothing
            oEditor.HeaderStyleContent = String.Empty
            oEditor.HeaderStyleContentElementID = StringResolver.kz(564804764)
            oEditor.Location = New Point(3, 194)
            oEditor.Name = StringResolver.kz(564804845)
            oEditor.Options.ConvertFileUrlsToLocalPaths = True
            oEditor.Options.CustomDOCTYPE = Nothing
            oEditor.Options.DefaultHtmlType = SpiceLogic.HtmlEditorControl.Domain.BOs.HtmlContentTypes.DocumentHtml
            oEditor.Options.FooterTagNavigatorFont = Nothing
            oEditor.Options.FooterTagNavigatorTextColor = Color.Teal
            oEditor.Options.FTPSettingsForRemoteResources.Host = Nothing
            oEditor.Options.FTPSettingsForRemoteResources.Password = Nothing
            oEditor.Options.FTPSettingsForRemoteResources.RemoteFolderPath = Nothing
            oEditor.Options.FTPSettingsForRemoteResources.UrlOfTheRemoteFolderPath = Nothing
            oEditor.Options.FTPSettingsForRemoteResources.UserName = Nothing
            oEditor.Options.ZeroBorderTableGuidelineCSS = StringResolver.kz(564804803)
            oEditor.ScrollBarSetting = SpiceLogic.HtmlEditorControl.Domain.BOs.ScrollBarVisibility.[Default]
            oEditor.Size = New Size(821, 500)
            oEditor.SpellCheckOptions.CurlyUnderlineImageFilePath = Nothing
            oEditor.SpellCheckOptions.DictionaryFilePath = Nothing
            oEditor.SpellCheckOptions.UserDictionaryFilePath = String.Empty
            oEditor.SpellCheckOptions.WaitAlertMessage = StringResolver.kz(564790193)
            oEditor.DocumentHtml = Content.HtmlBody
            Content.Message = oEditor.Content.GetEmailMessageWithLocalImagesEmbedded()
        End If

        oMail = Content.Message
        oMime = New MimeMessage

        ' A settings value equal to one StringResolver.kz string switches to per-job SMTP settings
        ' from the database. Otherwise the host, port, user, password and auth flag come from the
        ' settings file.
        If ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790205), StringResolver.kz(564802831)) = StringResolver.kz(564802867) Then
            LoadSenderSettings(lJobId, sHost, iPort, sUser, sPassword, bAuth)
        Else
            sHost = ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790167), StringResolver.kz(564793467))
            ' The first test uses the same string passed as the fourth argument when reading the
            ' host, so it catches the case where the call returns that argument, and the user is
            ' told. A second specific host value fails silently.
            If sHost = StringResolver.kz(564793467) Then
                MsgBox(StringResolver.kz(564790245))
                bSuccess = False
            ElseIf sHost = StringResolver.kz(564790031) Then
                bSuccess = False
            End If
            ' CInt throws on a non-numeric port. This is outside any Try, so the exception leaves
            ' SendMail.
            iPort = CInt(ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790122), StringResolver.kz(564790138)))
            sUser = ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790083), String.Empty)
            sPassword = ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790099), String.Empty)
            bAuth = CInt(ConnectionStringFactory.ReadIniValue(sBasePath & StringResolver.kz(564803071), StringResolver.kz(564803023), StringResolver.kz(564790109), StringResolver.kz(564802831))) = 1
        End If

        ' Each recipient goes into both messages under the same kind, and the address doubles as
        ' the MailboxAddress display name. A type matching none of the three cases is left out. A
        ' Nothing list blocks sending.
        If Content.Recipients IsNot Nothing Then
            For Each oRecipient As MailRecipient In Content.Recipients
                Select Case oRecipient.RecipientType
                    Case StringResolver.kz(564802714)
                        oMail.To.Add(oRecipient.Address)
                        oMime.To.Add(New MailboxAddress(oRecipient.Address, oRecipient.Address))
                    Case StringResolver.kz(564802787)
                        oMail.CC.Add(oRecipient.Address)
                        oMime.Cc.Add(New MailboxAddress(oRecipient.Address, oRecipient.Address))
                    Case StringResolver.kz(564802792)
                        oMail.Bcc.Add(oRecipient.Address)
                        oMime.Bcc.Add(New MailboxAddress(oRecipient.Address, oRecipient.Address))
                End Select
            Next
        Else
            bSuccess = False
        End If

        oBuilder = New BodyBuilder

        If Content.Attachments IsNot Nothing Then
            ' Each file is attached to the System.Net message by path and to the MIME builder by
            ' its bytes under its bare file name. A file removed since it was listed throws here,
            ' outside any Try.
            For Each sAttachment As String In Content.Attachments
                Dim oAttachment As New System.Net.Mail.Attachment(sAttachment)
                oMail.Attachments.Add(oAttachment)
                bData = File.ReadAllBytes(sAttachment)
                oBuilder.Attachments.Add(Path.GetFileName(sAttachment), bData)
            Next
        End If

        ' The sender must pass UtilityFunctions.MatchesPattern. The display name is used only when
        ' non-empty; otherwise the address also serves as the MIME display name.
        If UtilityFunctions.MatchesPattern(Content.SenderAddress) Then
            If Content.SenderName IsNot Nothing AndAlso Content.SenderName.Length > 0 Then
                oMail.From = New System.Net.Mail.MailAddress(Content.SenderAddress, Content.SenderName)
                oMime.From.Add(New MailboxAddress(Content.SenderName, Content.SenderAddress))
            Else
                oMail.From = New System.Net.Mail.MailAddress(Content.SenderAddress)
                oMime.From.Add(New MailboxAddress(Content.SenderAddress, Content.SenderAddress))
            End If
        Else
            bSuccess = False
        End If

        oMail.Subject = Content.Subject
        oMime.Subject = Content.Subject

        oTextView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(Content.TextBody, Nothing, StringResolver.kz(564789439))
        oMail.AlternateViews.Add(oTextView)
        oMail.IsBodyHtml = True
        oBuilder.TextBody = Content.TextBody

        ' The HTML body is rewritten in Content itself, case-insensitive and with Singleline so a
        ' match can span lines. The rewritten body is the one sent and the one stored by
        ' SaveOutgoingMessage.
        Content.HtmlBody = Regex.Replace(Content.HtmlBody, StringResolver.kz(564789388), StringResolver.kz(564789407), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        oHtmlView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(Content.HtmlBody, Nothing, StringResolver.kz(564789489))
        oMail.AlternateViews.Add(oHtmlView)
        oBuilder.HtmlBody = Content.HtmlBody

        oMime.Body = oBuilder.ToMessageBody()

        If bSuccess Then
            Dim iStatus As Integer
            Dim sHtml As String
            Dim oSmtp As New SmtpClient

            ' Connect (with useSsl False) and Authenticate run before the command is checked, so
            ' an SMTP connection is opened for every command. Both sit outside the Try, so a
            ' connection or login failure leaves SendMail by exception before any status is saved.
            ' Authentication depends only on sUser being non-empty.
            oSmtp.Connect(sHost, iPort, False)
            If Len(sUser) > 0 Then oSmtp.Authenticate(sUser, sPassword)

            Cursor.Current = Cursors.WaitCursor

            sHtml = Content.HtmlBody
            UtilityFunctions.StripPattern(sHtml)

            ' Stored with status 2 before the send attempt. UpdateStatus changes it to 1 or -1
            ' afterwards.
            SaveOutgoingMessage(lJobId, 2)

            Try
                ' Only this command sends over SMTP and disconnects. Any other command still
                ' counts as success here and goes on to the hand-off branch below.
                If sCommand = StringResolver.kz(564804967) Then
                    oSmtp.Send(oMime)
                    oSmtp.Disconnect(True)
                End If
                iStatus = 1
                bSuccess = True
            Catch ex As Exception
                ' A send failure is shown with the message, any inner message and the details from
                ' DescribeException, and is recorded as status -1.
                iStatus = -1
                bSuccess = False
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message IsNot Nothing Then
                    MsgBox(StringResolver.kz(564789441) & ex.Message & StringResolver.kz(564789299) & ex.InnerException.Message & StringResolver.kz(564802289) & DescribeException(ex) & StringResolver.kz(564789305))
                Else
                    MsgBox(StringResolver.kz(564789441) & ex.Message & StringResolver.kz(564802289) & DescribeException(ex) & StringResolver.kz(564789305))
                End If
            End Try

            Cursor.Current = Cursors.Default
            UpdateStatus(lJobId, iStatus)

            ' The hand-off for non-SMTP commands depends on the sender's settings. A matching send
            ' method writes the System.Net message to a GUID-named file under sBasePath,
            ' optionally strips header lines and starts the configured viewer with the file.
            ' Otherwise the interop class or SendViaOutlook takes over.
            If sCommand <> StringResolver.kz(564804967) Then
                Dim oSenderInfo As SenderInfo = ReadSenderInfo(CInt(lSenderId))

                If oSenderInfo.SendMethod = StringResolver.kz(564793056) Then
                    oMail.Headers.Add(StringResolver.kz(564789254), StringResolver.kz(564802867))
                    Dim sGuid As String = Guid.NewGuid().ToString
                    Dim sFile As String = sBasePath & StringResolver.kz(564789265) & sGuid & StringResolver.kz(564789346)
                    MessageFileWriter.Write(oMail, sFile)

                    ' StripHeaderLines returns a new path and deletes the old file, so sFile is
                    ' reassigned before the existence check.
                    If oSenderInfo.StripHeaders = StringResolver.kz(564802867) Then sFile = StripHeaderLines(sFile)

                    If oSenderInfo.ViewerPath.Length > 0 Then
                        If File.Exists(sFile) Then
                            Dim oStart As New ProcessStartInfo
                            oStart.FileName = oSenderInfo.ViewerPath
                            oStart.WorkingDirectory = sBasePath
                            oStart.Arguments = StringResolver.kz(564789353) & sFile
                            Process.Start(oStart)
                        Else
                            MsgBox(StringResolver.kz(564789365) & sFile & StringResolver.kz(564789339) & sFile)
                        End If
                    Else
                        MsgBox(StringResolver.kz(564789640) & sFile)
                    End If
                ElseIf My.Settings.ViaOutlookInterop Then
                    ' Chosen only by My.Settings.ViaOutlookInterop; this class receives the whole
                    ' Content and the command.
                    Dim oOutlook As New WindowsApplication1.Outlook2
                    oOutlook.Send(Content, sCommand)
                Else
                    SendViaOutlook(sCommand)
                End If
            End If
        Else
            ' Failed preconditions end up here: nothing is saved, sent or status-updated.
            MsgBox(StringResolver.kz(564789564))
        End If

        ' Disposing the System.Net message also disposes its attachments and views.
        ' Content.Message is the same object, so it cannot be reused after this call.
        oMail.Dispose()
        Return bSuccess
    End Function

    ''' <summary>
    ''' Copies the file line by line into a new GUID-named file under the same prefix. Lines
    ''' starting with a given StringResolver.kz string are dropped, but only among the first 15
    ''' lines; e.g. such a line is dropped as the third line of the file but kept as the sixteenth.
    ''' The original is then deleted, with failures ignored, and the new path is returned.
    ''' </summary>
    Private Function StripHeaderLines(ByVal sFile As String) As String
        Dim oStream As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite)
        Dim oReader As New StreamReader(oStream)
        Dim sLine As String
        Dim sGuid As String = Guid.NewGuid().ToString
        Dim sNewFile As String = sBasePath & StringResolver.kz(564789265) & sGuid & StringResolver.kz(564789346)
        Dim oWriter As New StreamWriter(sNewFile)
        Dim iLine As Integer

        While Not oReader.Peek < 0
            sLine = oReader.ReadLine
            iLine += 1
            ' A null line is always written. Otherwise a line is kept unless it both starts with
            ' the prefix and lies within the first 15 lines.
            If Not (sLine IsNot Nothing AndAlso sLine.StartsWith(StringResolver.kz(564789610))) OrElse iLine > 15 Then
                oWriter.WriteLine(sLine)
            End If
        End While

        oWriter.Flush()
        oWriter.Close()
        ' Closing the reader also closes the FileStream, which must happen before File.Delete,
        ' since an open handle would make the delete fail.
        oReader.Close()

        Try
            File.Delete(sFile)
        Catch ex As Exception
        End Try

        Return sNewFile
    End Function

    ''' <summary>
    ''' The outputs start at defaults (empty host, port 25, no user, no auth), so callers get values
    ''' even on failure. One row for the job overrides each non-null column. No row raises an
    ''' exception that the Catch shows, leaving the defaults in place.
    ''' </summary>
    Public Sub LoadSenderSettings(ByVal lId As Long, ByRef sHost As String, ByRef iPort As Integer, ByRef sUser As String, ByRef sPassword As String, ByRef bAuth As Boolean)
        sHost = String.Empty
        iPort = 25
        sUser = String.Empty
        sPassword = String.Empty
        bAuth = False

        Try
            Dim sSQL As String = StringResolver.kz(564789622)
            sSQL &= StringResolver.kz(564821682)
            sSQL &= StringResolver.kz(564821643)
            sSQL = sSQL & StringResolver.kz(564821705) & lId.ToString

            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            If dc.HasRows Then
                dc.Read()
                If Not IsDBNull(dc.GetValue(0)) Then sHost = CStr(dc.GetValue(0))
                If Not IsDBNull(dc.GetValue(1)) Then iPort = CInt(dc.GetValue(1))
                If Not IsDBNull(dc.GetValue(2)) Then sUser = CStr(dc.GetValue(2))
                If Not IsDBNull(dc.GetValue(3)) Then sPassword = CStr(dc.GetValue(3))
                ' Late-bound comparison; the flag is true only when the column equals 1.
                If Not IsDBNull(dc.GetValue(4)) Then bAuth = (dc.GetValue(4) = 1)
            Else
                Throw New Exception(StringResolver.kz(564821533))
            End If

            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564821577))
        End Try
    End Sub

    ''' <summary>
    ''' Works on a late-bound mail item. It reads the item's HTML and, for each image source
    ''' captured by group 1 of the pattern, replaces that source with a StringResolver.kz prefix
    ''' plus a counter. It attaches the file and sets two attachment properties: a content type from
    ''' GetContentType and an id built from another prefix plus the same counter; for the third
    ''' match both use 3. Per-image errors are ignored, and the HTML is written back once at the
    ''' end.
    ''' </summary>
    Private Function EmbedInlineImages(ByRef oApp As Object, ByRef oItem As Object) As Boolean
        Dim sHtml As String = CStr(CallByName(oItem, StringResolver.kz(564821597), CallType.Get))
        Dim oRegex As New Regex(StringResolver.kz(564800999), RegexOptions.IgnoreCase)
        Dim oMatches As MatchCollection
        Dim iCount As Integer = 0

        oMatches = oRegex.Matches(sHtml)

        Dim sContentType As String

        If oMatches.Count > 0 Then
            For Each oMatch As Match In oMatches
                iCount += 1
                ' Replace hits every occurrence of the source, so a repeated image is rewritten on
                ' its first match. Its later match still adds another attachment under the next
                ' counter, while the HTML keeps pointing at the first.
                sHtml = sHtml.Replace(oMatch.Groups(1).Value, StringResolver.kz(564800970) & iCount.ToString)

                Try
                    Dim oAttachment As Object = CallByName(CallByName(oItem, StringResolver.kz(564821932), CallType.Get), StringResolver.kz(564800800), CallType.Get, oMatch.Groups(1).Value)
                    sContentType = GetContentType(oMatch.Groups(1).Value)
                    CallByName(CallByName(oAttachment, StringResolver.kz(564800814), CallType.Get), StringResolver.kz(564800769), CallType.Method, StringResolver.kz(564800791), sContentType)
                    CallByName(CallByName(oAttachment, StringResolver.kz(564800814), CallType.Get), StringResolver.kz(564800769), CallType.Method, StringResolver.kz(564801862), StringResolver.kz(564800850) & iCount.ToString)
                Catch ex As Exception
                End Try
            Next
        End If

        CallByName(oItem, StringResolver.kz(564821597), CallType.Let, sHtml)
        Return True
    End Function

    Private Function IsAvailable() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Looks up the lowercased extension under HKEY_CLASSES_ROOT and returns its named value when
    ''' present, otherwise a StringResolver.kz default. The result therefore depends on the
    ''' registrations of the local machine.
    ''' </summary>
    Private Function GetContentType(ByVal sFile As String) As String
        Dim sType As String = StringResolver.kz(564801228)
        Dim sExtension As String = Path.GetExtension(sFile).ToLower
        Dim oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sExtension)

        If oKey IsNot Nothing AndAlso oKey.GetValue(StringResolver.kz(564801066)) IsNot Nothing Then
            sType = oKey.GetValue(StringResolver.kz(564801066)).ToString
        End If

        Return sType
    End Function

    ''' <summary>
    ''' The first query on lRecordId yields a key, a kind (one string when column 1 equals 12,
    ''' another otherwise) and a group. The second query lists rows for them, using lFilterId when
    ''' it is non-zero. Each row is cached in sRecordTable from row 1 up, and its text is added to
    ''' the combo only when the comparison with the previous row's text finds a difference. Returns
    ''' the combo index holding lSelectedId, or -1.
    ''' </summary>
    Public Function FillRecordCombo(ByVal lSelectedId As Long, ByRef cboRecords As ComboBox) As Integer
        Dim iRow As Integer = 0
        Dim iSelected As Integer = -1
        Dim iItem As Integer = -1
        Dim sSQL As String
        Dim lKey As Long = 0
        Dim lGroup As Long = 0
        Dim sKind As String = String.Empty

        Try
            sSQL = StringResolver.kz(564821890) & lRecordId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            If dc.HasRows Then
                If Not IsDBNull(dc.GetValue(0)) Then lKey = CLng(dc.GetValue(0))
                If Not IsDBNull(dc.GetValue(1)) Then
                    If dc.GetValue(1) = 12 Then
                        sKind = StringResolver.kz(564821827)
                    Else
                        sKind = StringResolver.kz(564821832)
                    End If
                End If
                If Not IsDBNull(dc.GetValue(2)) Then lGroup = CLng(dc.GetValue(2))
            End If
            dc.Close()

            If lFilterId = 0 Then
                sSQL = StringResolver.kz(564821841) & lKey.ToString & StringResolver.kz(564821200) & sKind & StringResolver.kz(564821094) & lGroup.ToString & StringResolver.kz(564821487)
            Else
                sSQL = StringResolver.kz(564821270) & CStr(lFilterId) & StringResolver.kz(564820661) & lKey.ToString & StringResolver.kz(564821200) & sKind & StringResolver.kz(564820685) & lGroup.ToString & StringResolver.kz(564821487)
            End If

            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()

            While dc.Read
                ' Compares the lowercased text stored for the previous row with the result of a
                ' Strings method, named by StringResolver.kz and invoked by reflection, applied to
                ' the new text. Row 0 is never written.
                If LCase(sRecordTable(iRow, 2)) <> GetType(Strings).InvokeMember(StringResolver.kz(564820572), System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static, Nothing, Nothing, New Object() {dc.GetValue(1)}) Then
                    iItem += 1
                    cboRecords.Items.Add(dc.GetValue(1).ToString)
                End If

                ' Rows are written at iRow+1, so the 600th row fills the last slot and a 601st row
                ' throws. The Catch then reports it, with the combo already holding the earlier
                ' rows.
                sRecordTable(iRow + 1, 1) = Format(dc.GetValue(0), StringResolver.kz(564801678))
                sRecordTable(iRow + 1, 2) = dc.GetValue(1).ToString
                sRecordTable(iRow + 1, 3) = dc.GetValue(2).ToString

                ' iItem is the index of the last added combo item, so a selected id on a collapsed
                ' row maps to the item of the row before it. For example, texts A, A, B where the
                ' repeat compares equal give items 0, 0, 1, and an id on the second row returns 0.
                If CLng(dc.GetValue(0)) = lSelectedId Then iSelected = iItem
                iRow += 1
            End While

            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564820904))
        End Try

        Return iSelected
    End Function

    ''' <summary>
    ''' Rebuilds the combo from cached rows whose column 2 equals sKey, showing column 3, a
    ''' separator and column 1. iSelected counts added items until the selected id is found, giving
    ''' its index; e.g. matching ids 10, 20, 30 with 20 selected returns 1. An absent id returns the
    ''' last item's index, lSelectedId 0 forces 0, and an empty key returns -1 with an empty combo.
    ''' </summary>
    Public Function FillComboByKey(ByVal sKey As String, ByRef cboRecords As ComboBox, ByVal lSelectedId As Long) As Integer
        Dim iRow As Integer = 1
        Dim iSelected As Integer = -1

        cboRecords.Items.Clear()

        Dim bFound As Boolean

        If sKey.Length > 0 Then
            For iRow = 1 To 600
                If sRecordTable(iRow, 2) = sKey Then
                    cboRecords.Items.Add(sRecordTable(iRow, 3) & StringResolver.kz(564820864) & sRecordTable(iRow, 1))
                    If Not bFound Then iSelected += 1
                    ' CDbl parses the stored formatted id. It runs only for selected ids above 0
                    ' and needs that format to be numeric.
                    If lSelectedId > 0 AndAlso CDbl(sRecordTable(iRow, 1)) = lSelectedId Then bFound = True
                End If
            Next

            If lSelectedId = 0 Then iSelected = 0
        End If

        Return iSelected
    End Function

    ''' <summary>
    ''' Starts a fresh Content, rereads the job's recipients and then applies the stored message
    ''' row. That row supplies the template path, the subject, an optional sender, optional
    ''' To/Cc/Bcc values that replace the job's recipients of that kind, and up to three attachment
    ''' paths, followed by the job's own attachments. Placeholders in these values are resolved
    ''' while the message row's reader is still open. Finally the template becomes the HTML body,
    ''' and a plain-text body is derived from it.
    ''' </summary>
    Public Sub LoadMessage(ByVal lId As Long)
        Dim sSQL As String
        Dim lAttachments As New List(Of String)
        Dim sFile As String
        Dim sTemplate As String = String.Empty

        Content = New MailDispatch
        ReadRecipients(lJobId)

        Dim oFormatter As HtmlFormatter

        Try
            sSQL = StringResolver.kz(564820872) & lId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            If dc.HasRows Then
                If Not IsDBNull(dc.GetValue(0)) Then sTemplate = dc.GetValue(0).ToString

                If Not IsDBNull(dc.GetValue(2)) Then
                    Content.Subject = dc.GetValue(2).ToString
                Else
                    Content.Subject = String.Empty
                End If
                ' Only strings containing the StringResolver.kz marker are resolved, so plain
                ' subjects do not trigger the placeholder query.
                If Content.Subject.IndexOf(StringResolver.kz(564795406)) > -1 Then Content.Subject = ReplacePlaceholders(Content.Subject)

                ' The message's own sender is used only when its address passes the late-bound
                ' member check above 0, and its name only then. Otherwise both header values are
                ' taken, even if empty.
                If Not IsDBNull(dc.GetValue(3)) AndAlso CallByName(dc.GetValue(3), StringResolver.kz(564792223), CallType.Get) > 0 Then
                    Content.SenderAddress = CStr(dc.GetValue(3))
                    If Not IsDBNull(dc.GetValue(4)) AndAlso CallByName(dc.GetValue(4), StringResolver.kz(564792223), CallType.Get) > 0 Then Content.SenderName = CStr(dc.GetValue(4))
                Else
                    Content.SenderAddress = sSenderAddress
                    Content.SenderName = sSenderName
                End If

                Dim oTo As MailRecipient
                ' A stored To value becomes one recipient as written, not split like the job's
                ' address cells, and it replaces every job recipient of that kind.
                If Not IsDBNull(dc.GetValue(5)) AndAlso dc.GetValue(5).ToString.Length > 0 Then
                    oTo = New MailRecipient
                    oTo.Address = CStr(dc.GetValue(5))
                    oTo.RecipientType = StringResolver.kz(564802714)
                    If oTo.Address.IndexOf(StringResolver.kz(564795406)) > -1 Then oTo.Address = ReplacePlaceholders(oTo.Address)
                    RemoveRecipientsOfType(StringResolver.kz(564802714))
                    Content.Recipients.Add(oTo)
                End If

                Dim oCc As MailRecipient
                If Not IsDBNull(dc.GetValue(6)) AndAlso dc.GetValue(6).ToString.Length > 0 Then
                    oCc = New MailRecipient
                    oCc.Address = CStr(dc.GetValue(6))
                    oCc.RecipientType = StringResolver.kz(564802787)
                    If oCc.Address.IndexOf(StringResolver.kz(564795406)) > -1 Then oCc.Address = ReplacePlaceholders(oCc.Address)
                    RemoveRecipientsOfType(StringResolver.kz(564802787))
                    Content.Recipients.Add(oCc)
                End If

                Dim oBcc As MailRecipient
                If Not IsDBNull(dc.GetValue(7)) AndAlso dc.GetValue(7).ToString.Length > 0 Then
                    oBcc = New MailRecipient
                    oBcc.Address = CStr(dc.GetValue(7))
                    oBcc.RecipientType = StringResolver.kz(564802792)
                    If oBcc.Address.IndexOf(StringResolver.kz(564795406)) > -1 Then oBcc.Address = ReplacePlaceholders(oBcc.Address)
                    RemoveRecipientsOfType(StringResolver.kz(564802792))
                    Content.Recipients.Add(oBcc)
                End If

                ' Columns 8 to 10 hold optional attachment paths. Each is resolved for
                ' placeholders and kept only if the file exists.
                For i As Integer = 8 To 10
                    If Not IsDBNull(dc.GetValue(i)) Then
                        sFile = CStr(dc.GetValue(i))
                        If sFile.IndexOf(StringResolver.kz(564795406)) > -1 Then sFile = ReplacePlaceholders(sFile)
                        If File.Exists(sFile) Then lAttachments.Add(sFile)
                    End If
                Next

                dc.Close()

                ' The same command is reused with new text. The job's attachments are appended
                ' after the message's own, and Content.Attachments is set only when the message
                ' row existed.
                sSQL = StringResolver.kz(564799702) & lJobId.ToString
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()

                While dc.Read
                    If Not IsDBNull(dc.GetValue(0)) Then
                        sFile = CStr(dc.GetValue(0))
                        If File.Exists(sFile) Then lAttachments.Add(sFile)
                    End If
                End While

                Content.Attachments = lAttachments
            End If

            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564820801))
        End Try

        oFormatter = New HtmlFormatter
        ' Runs outside the Try. With no message row the template path is empty, so
        ' MergeTemplateFile shows its missing-file message and the body becomes empty.
        Content.HtmlBody = MergeTemplateFile(lId, sTemplate)
        Content.TextBody = oFormatter.ToPlainText(Content.HtmlBody)
    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt never shifts an entry that has yet to be checked. For example,
    ''' with kinds To, To, Cc, removing To deletes index 1, then index 0, leaving Cc.
    ''' </summary>
    Private Sub RemoveRecipientsOfType(ByVal sType As String)
        Dim iLast As Integer = Content.Recipients.Count - 1
        For i As Integer = iLast To 0 Step -1
            If Content.Recipients(i).RecipientType = sType Then Content.Recipients.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Concatenates the results of three queries on lRecordId into one text. The first row of the
    ''' first query contributes up to six labelled columns, with column 5 placed before column 4 and
    ''' reusing column 3's label; later rows add only column 0. Each row of the second and third
    ''' queries adds its column 0 under its own label. Null columns are skipped, and on error the
    ''' text gathered so far is returned after a message.
    ''' </summary>
    Public Function BuildHistoryText() As String
        Dim sText As String = String.Empty
        Dim bFirst As Boolean = True

        Try
            Dim sSQL As String = StringResolver.kz(564820827)
            sSQL &= StringResolver.kz(564820023)
            sSQL &= StringResolver.kz(564819976)
            sSQL &= StringResolver.kz(564820055)
            sSQL &= StringResolver.kz(564820376)
            sSQL &= StringResolver.kz(564820262)
            sSQL &= StringResolver.kz(564820289)
            sSQL &= StringResolver.kz(564819604)
            sSQL &= StringResolver.kz(564819493)
            sSQL = sSQL & StringResolver.kz(564819523) & Str(lRecordId)

            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            While dc.Read
                If bFirst Then
                    If Not IsDBNull(dc.GetValue(0)) Then sText += StringResolver.kz(564819873) & dc.GetValue(0) + StringResolver.kz(564802201)
                    If Not IsDBNull(dc.GetValue(1)) Then sText += StringResolver.kz(564819891) & dc.GetValue(1) + StringResolver.kz(564802201)
                    If Not IsDBNull(dc.GetValue(2)) Then sText += StringResolver.kz(564819840) & dc.GetValue(2) + StringResolver.kz(564802201)
                    If Not IsDBNull(dc.GetValue(3)) Then sText += StringResolver.kz(564819857) & dc.GetValue(3) + StringResolver.kz(564802201)
                    If Not IsDBNull(dc.GetValue(5)) Then sText += StringResolver.kz(564819857) & dc.GetValue(5) + StringResolver.kz(564802201)
                    If Not IsDBNull(dc.GetValue(4)) Then sText += StringResolver.kz(564819946) & dc.GetValue(4) + StringResolver.kz(564802201)
                    bFirst = False
                Else
                    If Not IsDBNull(dc.GetValue(0)) Then sText += StringResolver.kz(564819873) & dc.GetValue(0) + StringResolver.kz(564802201)
                End If
            End While
            dc.Close()

            sSQL = StringResolver.kz(564819960)
            sSQL &= StringResolver.kz(564819744)
            sSQL &= StringResolver.kz(564819760)
            sSQL &= StringResolver.kz(564820376)
            sSQL &= StringResolver.kz(564820262)
            sSQL = sSQL & StringResolver.kz(564819827) & Str(lRecordId)

            oCmd = New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            While dc.Read
                If Not IsDBNull(dc.GetValue(0)) Then sText += StringResolver.kz(564819792) & dc.GetValue(0) + StringResolver.kz(564802201)
            End While
            dc.Close()

            sSQL = StringResolver.kz(564819121)
            sSQL &= StringResolver.kz(564819086)
            sSQL &= StringResolver.kz(564819178)
            sSQL = sSQL & StringResolver.kz(564819523) & Str(lRecordId)

            oCmd = New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()

            While dc.Read
                If Not IsDBNull(dc.GetValue(0)) Then sText += StringResolver.kz(564819003) & dc.GetValue(0) + StringResolver.kz(564802201)
            End While
            dc.Close()

            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564818962))
        End Try

        Return sText
    End Function

    ''' <summary>
    ''' Returns column 0 of the first row, or an empty string when it is null. With no row, GetValue
    ''' after the failed Read throws, which the Catch reports, so the result is empty then too.
    ''' </summary>
    Public Function GetFirstValue(ByVal lId As Long) As String
        Dim sResult As String = String.Empty

        Try
            Dim sSQL As String = StringResolver.kz(564819049) & lId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()
            dc.Read()
            If Not IsDBNull(dc.GetValue(0)) Then sResult = CStr(dc.GetValue(0))
            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564819443))
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Reads column 0 of one row for a key in the named table. Every error, including a null value
    ''' hitting CStr, is swallowed and gives an empty string.
    ''' </summary>
    Private Function LookupValue(ByVal sTable As String, ByVal sKey As String) As String
        Dim sSQL As String
        Dim sResult As String = String.Empty

        Try
            sSQL = StringResolver.kz(564819402) & sTable & StringResolver.kz(564819263) & Replace(sKey, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564801422)
            Dim oReader As Odbc.OdbcDataReader
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            oReader = oCmd.ExecuteReader()

            If oReader.HasRows Then
                oReader.Read()
                sResult = CStr(oReader.GetValue(0))
            End If

            oReader.Close()
            oCmd.Dispose()
        Catch ex As Exception
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Returns the value for the lowercased section and key under lSenderId, or sDefault when there
    ''' is no row or the value is null. Errors are not caught here.
    ''' </summary>
    Private Function LookupSenderText(ByVal sSection As String, ByVal sKey As String, ByVal iPosition As Integer, ByVal sDefault As String) As String
        Dim sResult As String = sDefault
        Dim sSQL As String = StringResolver.kz(564819216) & sSection.ToLower & StringResolver.kz(564819278) & sKey.ToLower & StringResolver.kz(564818601) & lSenderId.ToString
        Dim oReader As Odbc.OdbcDataReader
        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)

        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            If Not IsDBNull(oReader.GetValue(0)) Then
                sResult = CStr(oReader.GetValue(0))
            End If
        End If
        oReader.Close()
        oCmd.Dispose()

        Return sResult
    End Function

    ''' <summary>
    ''' Starts from a default send method and an empty viewer path, then scans this sender's
    ''' key/value rows. Three keys fill the three fields, and the last matching row wins.
    ''' StripHeaders stays Nothing when absent, which VB string comparison in SendMail treats as an
    ''' empty string.
    ''' </summary>
    Private Function ReadSenderInfo(ByVal iSenderId As Integer) As SenderInfo
        Dim sSQL As String
        Dim oReader As Odbc.OdbcDataReader
        Dim oInfo As SenderInfo

        oInfo = New SenderInfo
        oInfo.SendMethod = StringResolver.kz(564802831)
        oInfo.ViewerPath = String.Empty

        sSQL = StringResolver.kz(564818560) & iSenderId.ToString & StringResolver.kz(564818485)
        Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
        oReader = oCmd.ExecuteReader()

        If oReader.HasRows Then
            While oReader.Read
                ' Rows with either column null are skipped; And evaluates both checks.
                If Not IsDBNull(oReader.GetValue(0)) And Not IsDBNull(oReader.GetValue(1)) Then
                    If oReader.GetValue(0) = StringResolver.kz(564818451) Then oInfo.SendMethod = CStr(oReader.GetValue(1))
                    If oReader.GetValue(0) = StringResolver.kz(564818462) Then oInfo.ViewerPath = CStr(oReader.GetValue(1))
                    If oReader.GetValue(0) = StringResolver.kz(564818543) Then oInfo.StripHeaders = CStr(oReader.GetValue(1))
                End If
            End While
            oReader.Close()
        End If

        Return oInfo
    End Function

    ''' <summary>
    ''' Persists the current Content for job lId. It updates the job row with subject, status,
    ''' sender and the UTF-8 HTML body passed as a parameter. It replaces the recipient and
    ''' attachment rows by deleting and reinserting them, and adds a history row keyed by lLinkedId,
    ''' or by lFallbackId when there is no record. Statements run one at a time without a
    ''' transaction, so those before a failure stay applied; the failing SQL is shown and False
    ''' returned.
    ''' </summary>
    Public Function SaveOutgoingMessage(ByVal lId As Long, ByVal iStatus As Integer) As Boolean
        Dim oCmd As New Odbc.OdbcCommand
        Dim sSQL As String = String.Empty
        Dim bSuccess As Boolean = True
        ' Computed before the Try, so a Nothing HtmlBody throws out of the method instead of being
        ' reported.
        Dim bBody As Byte() = System.Text.Encoding.UTF8.GetBytes(Content.HtmlBody)

        oCmd.Connection = db

        Try
            If Content.Subject Is Nothing Then Content.Subject = String.Empty

            ' Before each text value is placed between two copies of one StringResolver.kz string,
            ' that string is replaced inside the value by another. The subject does this through
            ' Regex.Replace, so the string is read as a pattern there, while the other values use
            ' plain Replace.
            sSQL = StringResolver.kz(564818500) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818878) & Str(iStatus) & StringResolver.kz(564818844) & Replace(Content.SenderAddress, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818935) & lId.ToString
            oCmd.CommandText = sSQL
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue(StringResolver.kz(564818893), bBody)
            dc = oCmd.ExecuteReader()
            dc.Close()

            sSQL = StringResolver.kz(564818722) & lId.ToString
            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()

            For Each oRecipient As MailRecipient In Content.Recipients
                sSQL = StringResolver.kz(564818711) & lId.ToString & StringResolver.kz(564818085) & Replace(oRecipient.Address, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818099) & Replace(oRecipient.RecipientType, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818110)
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()
                dc.Close()
            Next

            sSQL = StringResolver.kz(564818055) & lId.ToString
            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()

            If Content.Attachments IsNot Nothing Then
                For Each sFile As String In Content.Attachments
                    sSQL = StringResolver.kz(564818170) & lId.ToString & StringResolver.kz(564818085) & sFile.Replace(StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818110)
                    oCmd.CommandText = sSQL
                    dc = oCmd.ExecuteReader()
                    dc.Close()
                Next
            End If

            If lRecordId > 0 Then
                sSQL = StringResolver.kz(564817973)
                sSQL = sSQL & StringResolver.kz(564818011) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lLinkedId) & StringResolver.kz(564818419)
            Else
                sSQL = StringResolver.kz(564818429)
                sSQL = sSQL & StringResolver.kz(564818011) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lFallbackId) & StringResolver.kz(564818419)
            End If

            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564818279) & sSQL)
            bSuccess = False
        Finally
            oCmd.Dispose()
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Inserts a new message built from Content with the given status, reads the new id with a
    ''' separate statement, and then adds its recipients, attachments and a history row. When
    ''' lRecordId &gt; 0 it first refreshes lLinkedId and zeroes lFallbackId, changing state that
    ''' later saves rely on. Returns the new id, or 0 when a failure happens before the id is read.
    ''' </summary>
    Public Function CreateMessageRecord(ByVal iStatus As Integer) As Object
        Dim oCmd As New Odbc.OdbcCommand
        Dim sSQL As String = String.Empty

        oCmd.Connection = db

        Dim lNewId As Long

        Try
            If lRecordId > 0 Then
                sSQL = StringResolver.kz(564818298) & Str(lRecordId)
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()
                dc.Read()
                lLinkedId = CLng(dc.GetValue(0))
                lFallbackId = 0
                dc.Close()
            Else
                lLinkedId = 0
            End If

            sSQL = StringResolver.kz(564817599) & Str(lLinkedId) & StringResolver.kz(564817450) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564817457) & Replace(Content.HtmlBody, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564817471) & Str(iStatus) & StringResolver.kz(564817412) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564817435) & Str(lFallbackId) & StringResolver.kz(564789976)
            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()

            ' The new id comes from a separate statement run right after the insert on the same
            ' connection.
            sSQL = StringResolver.kz(564817510)
            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Read()
            lNewId = CLng(dc.GetValue(0))
            dc.Close()

            For Each oRecipient As MailRecipient In Content.Recipients
                sSQL = StringResolver.kz(564818711) & lNewId.ToString & StringResolver.kz(564818085) & Replace(oRecipient.Address, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818099) & Replace(oRecipient.RecipientType, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818110)
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()
                dc.Close()
            Next

            ' There is no Nothing check on the attachment list here, unlike in
            ' SaveOutgoingMessage. An unset list throws and is reported, leaving the message and
            ' recipients already inserted.
            For Each sFile As String In Content.Attachments
                sSQL = StringResolver.kz(564818170) & lNewId.ToString & StringResolver.kz(564818085) & sFile.Replace(StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818110)
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()
                dc.Close()
            Next

            If lRecordId > 0 Then
                sSQL = StringResolver.kz(564817973)
                sSQL = sSQL & StringResolver.kz(564818011) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lLinkedId) & StringResolver.kz(564818419)
            Else
                sSQL = StringResolver.kz(564818429)
                sSQL = sSQL & StringResolver.kz(564818011) & Regex.Replace(Content.Subject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lFallbackId) & StringResolver.kz(564818419)
            End If

            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564817477) & sSQL)
        Finally
            oCmd.Dispose()
        End Try

        Return lNewId
    End Function

    ''' <summary>
    ''' Sets the job's status with one statement. Str adds a leading space to non-negative numbers,
    ''' so 1 becomes " 1" while -1 stays "-1".
    ''' </summary>
    Public Sub UpdateStatus(ByVal lId As Long, ByVal iStatus As Integer)
        Dim sSQL As String = String.Empty

        Try
            sSQL = StringResolver.kz(564817501) & Str(iStatus) & StringResolver.kz(564817853) & lId.ToString
            Dim oCmd As New Odbc.OdbcCommand(sSQL, db)
            dc = oCmd.ExecuteReader()
            dc.Close()
            oCmd.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564817818) & sSQL)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a history row with the given subject and body rather than Content's. With a record,
    ''' it first refreshes lLinkedId and zeroes lFallbackId, as CreateMessageRecord does; without
    ''' one, it zeroes lLinkedId. Errors show the failing SQL.
    ''' </summary>
    Public Sub SaveDraft(ByVal lId As Long, ByVal sSubject As String, ByVal sBody As String)
        Dim oCmd As New Odbc.OdbcCommand
        Dim sSQL As String = String.Empty

        oCmd.Connection = db

        Try
            If lRecordId > 0 Then
                sSQL = StringResolver.kz(564818298) & Str(lRecordId)
                oCmd.CommandText = sSQL
                dc = oCmd.ExecuteReader()
                dc.Read()
                lLinkedId = CLng(dc.GetValue(0))
                lFallbackId = 0
                dc.Close()

                sSQL = StringResolver.kz(564817973)
                sSQL = sSQL & StringResolver.kz(564817907) & Regex.Replace(sSubject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564789305) & Regex.Replace(sBody, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lLinkedId) & StringResolver.kz(564818419)
            Else
                lLinkedId = 0
                sSQL = StringResolver.kz(564818429)
                sSQL = sSQL & StringResolver.kz(564817907) & Regex.Replace(sSubject, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564789305) & Regex.Replace(sBody, StringResolver.kz(564801422), StringResolver.kz(564818865)) & StringResolver.kz(564818361) & Now.ToString(StringResolver.kz(564818317)) & StringResolver.kz(564818405) & Str(lSenderId) & StringResolver.kz(564802201) & Str(lFallbackId) & StringResolver.kz(564818419)
            End If

            oCmd.CommandText = sSQL
            dc = oCmd.ExecuteReader()
            dc.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, StringResolver.kz(564817882) & sSQL)
        Finally
            oCmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Drives a late-bound COM application. It creates an item, picks the session account whose
    ''' nested property equals the lowercased sender address, and adds recipients with kind codes 1,
    ''' 2 and 3, attachments, subject, HTML body and inline images. It then calls one of two item
    ''' methods depending on sCommand. Nothing here is inside a Try, so COM errors, including a
    ''' Nothing application, propagate through SendMail.
    ''' </summary>
    Private Sub SendViaOutlook(ByVal sCommand As String)
        Dim oApp As Object = GetOutlookApplication()
        Dim oItem As Object = CallByName(oApp, StringResolver.kz(564817704), CallType.Get, 0)
        Dim bAccountFound As Boolean = False
        Dim oSession As Object = CallByName(oItem, StringResolver.kz(564817721), CallType.Get)
        Dim oAccounts As Object = CallByName(oSession, StringResolver.kz(564817675), CallType.Get)
        Dim oRecipient As Object
        Dim iCount As Integer = CInt(CallByName(oAccounts, StringResolver.kz(564817690), CallType.Get))
        Dim i As Integer
        Dim oAccount As Object

        For i = 1 To iCount
            oAccount = oAccounts(i)
            ' Only the sender address is lowercased, so an account value containing upper-case
            ' letters never matches.
            If CallByName(CallByName(oAccount, StringResolver.kz(564817766), CallType.Get), StringResolver.kz(564817780), CallType.Get) = Content.SenderAddress.ToLower Then
                CallByName(oItem, StringResolver.kz(564817734), CallType.Set, oAccount)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oAccount)
                bAccountFound = True
                Exit For
            End If
        Next

        System.Runtime.InteropServices.Marshal.ReleaseComObject(oAccounts)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oSession)

        ' Without a matching account, and unless My.Settings.ForceSend is set, the command is
        ' replaced before the final choice between the two item methods.
        If Not bAccountFound And Not My.Settings.ForceSend Then
            sCommand = StringResolver.kz(564800721)
            MsgBox(StringResolver.kz(564800552) & Content.SenderAddress & StringResolver.kz(564800542))
        End If

        If Content.Recipients IsNot Nothing Then
            For Each oEntry As MailRecipient In Content.Recipients
                Select Case oEntry.RecipientType
                    Case StringResolver.kz(564802714)
                        oRecipient = CallByName(CallByName(oItem, StringResolver.kz(564817753), CallType.Get), StringResolver.kz(564800800), CallType.Get, oEntry.Address)
                        CallByName(oRecipient, StringResolver.kz(564817070), CallType.Let, 1)
                    Case StringResolver.kz(564802787)
                        oRecipient = CallByName(CallByName(oItem, StringResolver.kz(564817753), CallType.Get), StringResolver.kz(564800800), CallType.Get, oEntry.Address)
                        CallByName(oRecipient, StringResolver.kz(564817070), CallType.Let, 2)
                    Case StringResolver.kz(564802792)
                        oRecipient = CallByName(CallByName(oItem, StringResolver.kz(564817753), CallType.Get), StringResolver.kz(564800800), CallType.Get, oEntry.Address)
                        CallByName(oRecipient, StringResolver.kz(564817070), CallType.Let, 3)
                End Select
            Next
        End If

        If Content.Attachments IsNot Nothing Then
            For Each sFile As String In Content.Attachments
                CallByName(CallByName(oItem, StringResolver.kz(564821932), CallType.Get), StringResolver.kz(564800800), CallType.Method, sFile)
            Next
        End If

        CallByName(oItem, StringResolver.kz(564817077), CallType.Let, Content.Subject)
        CallByName(oItem, StringResolver.kz(564817031), CallType.Let, 2)
        CallByName(oItem, StringResolver.kz(564821597), CallType.Let, Content.HtmlBody)

        ' Runs after the body is set, because EmbedInlineImages reads and rewrites that same HTML
        ' property.
        EmbedInlineImages(oApp, oItem)

        If sCommand = StringResolver.kz(564804258) Then
            CallByName(oItem, StringResolver.kz(564801269), CallType.Method)
        Else
            CallByName(oItem, StringResolver.kz(564817044), CallType.Method)
        End If

        oItem = Nothing
        oApp = Nothing
    End Sub

    Private Sub HandleCommand(ByVal sCommand As String)
    End Sub

    ''' <summary>
    ''' Uses the running instance when GetObject finds one. Otherwise it starts the program at the
    ''' path from ReadFromComObject, minimised, and pumps DoEvents until the object registers or the
    ''' process exits. If the process exits first, the final GetObject throws and the method returns
    ''' Nothing after a message.
    ''' </summary>
    Private Function GetOutlookApplication() As Object
        Dim oApp As Object

        Try
            If IsObjectRunning(StringResolver.kz(564817126)) Then
                oApp = GetObject(Nothing, StringResolver.kz(564817126))
            Else
                Dim sPath As String = ReadFromComObject(StringResolver.kz(564817148))
                ' Shell returns a process id, which is turned into a Process so that HasExited can
                ' end the wait.
                Dim oProcess As Process = Process.GetProcessById(Shell(sPath, AppWinStyle.MinimizedFocus))
                While Not IsObjectRunning(StringResolver.kz(564817126)) AndAlso Not oProcess.HasExited
                    Application.DoEvents()
                End While
                oApp = GetObject(Nothing, StringResolver.kz(564817126))
            End If
        Catch ex As Exception
            oApp = Nothing
            If ex.InnerException IsNot Nothing Then
                MsgBox(StringResolver.kz(564817106) & ex.Message & StringResolver.kz(564816955) & ex.InnerException.Message)
            Else
                MsgBox(StringResolver.kz(564817106) & ex.Message)
            End If
        End Try

        Return oApp
    End Function

    ''' <summary>
    ''' Treats any exception from GetObject as not running; on success the reference obtained is
    ''' simply discarded.
    ''' </summary>
    Private Function IsObjectRunning(ByVal sClass As String) As Boolean
        Dim bRunning As Boolean
        Dim oObject As Object

        Try
            oObject = GetObject(Nothing, sClass)
            bRunning = True
        Catch ex As Exception
            bRunning = False
            oObject = Nothing
        End Try

        Return bRunning
    End Function

    ''' <summary>
    ''' Creates a COM object from a StringResolver.kz class name and reads a keyed property, with
    ''' sKey wrapped between two fixed strings. Any error returns an empty string; one specific
    ''' error number passes silently, and others are shown.
    ''' </summary>
    Public Function ReadFromComObject(ByVal sKey As String) As String
        Dim sResult As String = String.Empty
        Dim oShell As Object

        Try
            oShell = CreateObject(StringResolver.kz(564816913), String.Empty)
            sResult = CStr(CallByName(oShell, StringResolver.kz(564816997), CallType.Get, StringResolver.kz(564817015) & sKey & StringResolver.kz(564817281)))
        Catch ex As Exception
            oShell = Nothing
            If Err.Number <> -2147024894 Then
                MsgBox(StringResolver.kz(564817289) & CStr(Err.Number) & StringResolver.kz(564817350) & Err.Description, MsgBoxStyle.Critical, StringResolver.kz(564817215))
            End If
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Builds a report of the exception's type, its HRESULT in a StringResolver.kz format, its
    ''' message and its stack trace, then one line per frame with a known line number.
    ''' GetFileLineNumber gives 0 when no debug symbols are available, so such frames add nothing.
    ''' Any failure while building the report returns that failure's message instead.
    ''' </summary>
    Private Function DescribeException(ByVal ex As Exception) As String
        Dim sText As String = String.Empty

        Try
            Dim iHResult As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            sText = ex.GetType.ToString & StringResolver.kz(564817179) & iHResult.ToString(StringResolver.kz(564817249)) & StringResolver.kz(564817262) & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine

            Dim oTrace As New StackTrace(ex, True)
            Dim oFrames As StackFrame() = oTrace.GetFrames()

            For Each oFrame As StackFrame In oFrames
                If oFrame.GetFileLineNumber() > 0 Then
                    sText = sText & StringResolver.kz(564817268) & CStr(oFrame.GetFileLineNumber()) & StringResolver.kz(564817216) & Path.GetFileName(oFrame.GetFileName()) & Environment.NewLine
                End If
            Next
        Catch exInner As Exception
            sText = exInner.Message
        End Try

        Return sText
    End Function

    ''' <summary>
    ''' Per-sender delivery settings filled by ReadSenderInfo and read only in SendMail's branch for
    ''' non-SMTP commands.
    ''' </summary>
    Private Structure SenderInfo
        Public SendMethod As String
        Public ViewerPath As String
        Public StripHeaders As String
    End Structure

End Class
