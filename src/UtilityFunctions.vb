' Collects stateless helpers for file size, Windows file-type lookup, opening a file with its
' registered command, e-mail pattern checks, random 32-character codes, tag stripping and UTF-8
' encoding. Both registry helpers read HKEY_CLASSES_ROOT the same way: the lower-cased extension,
' dot included, names the key whose default value is the file type.
Imports System.IO
Imports System.Text.RegularExpressions

Friend Module UtilityFunctions
    Function GetFileSize(ByVal FileName As String) As Long
        'In Bytes

        Dim finfo As New FileInfo(FileName)
        GetFileSize = finfo.Length

    End Function
    ''' <summary>
    ''' Returns the default value of HKCR\.ext, or the fixed text "Extension too weak." when the key
    ''' or its value is missing; "Report.PDF" looks up ".pdf".
    ''' </summary>
    Function GetRegisteredFileType(ByVal FileName As String) As String
        GetRegisteredFileType = "Extension too weak."
        Dim Extension As String = Path.GetExtension(FileName).ToLower()

        'scan registry for the value of the extensions
        ' file type (HKCR\.?)
        Dim rkSubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Extension)
        If Not rkSubKey Is Nothing AndAlso Not rkSubKey.GetValue("") Is Nothing Then
            GetRegisteredFileType = rkSubKey.GetValue("").ToString
        End If
        Return GetRegisteredFileType
    End Function
    Sub RunRegisteredVerb(ByVal FileName As String)
        Dim Extension As String = Path.GetExtension(FileName).ToLower()
        Dim sFileType, Command As String

        'scan registry for the value of the extensions
        ' file type (HKCR\.?), then look up its open command
        Dim rkSubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Extension)
        ' In the second lookup, the file type's shell\open\command default value supplies the
        ' command line; if either key or value is missing, nothing is launched.
        If Not rkSubKey Is Nothing AndAlso Not rkSubKey.GetValue(String.Empty) Is Nothing Then
            sFileType = rkSubKey.GetValue(String.Empty).ToString & "\shell\open\command"

            rkSubKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sFileType)
            If Not rkSubKey Is Nothing AndAlso Not rkSubKey.GetValue(String.Empty) Is Nothing Then
                Command = rkSubKey.GetValue(String.Empty).ToString

                ' a file name never contains a quote; it would end the quoted argument
                If FileName.IndexOf(""""c) >= 0 Then Exit Sub

                ' replace %1 if it exists, append the quoted file name otherwise
                If Command.IndexOf("%1") > 0 Then
                    ' A quoted "%1" is first reduced to a bare %1 so the name is not quoted twice;
                    ' "app.exe" "%1" with a b.txt becomes "app.exe" "a b.txt".
                    Command = Command.Replace("""%1""", "%1").Replace("%1", """" & FileName & """")
                Else
                    Command = Command & " """ & FileName & """"
                End If
                Shell(Command, AppWinStyle.NormalFocus)
            End If
        End If
    End Sub
    Function MatchesPattern(ByVal mailaddress As String) As Boolean

        Dim pattern As String = "[\w_]+(\.[\w_]+)*@[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*\.[a-zA-Z]{2,4}"

        Dim match As Match = Regex.Match(mailaddress, pattern)
        If match.Success Then

            Return True
        Else

            Return False
        End If

    End Function

    Function GenerateRandomCode() As String
        Dim Characters, Pw, Letter As String
        Dim Length As Integer
        'Wort aus Buchstaben erstellen
        Characters = "abcdefghijklmnopqrstuvwxyz0123456789"
        Pw = String.Empty
        Length = Len(Characters)
        Randomize()
        ' Positions 6 and 21 take the first and second digits of the current milliseconds (047
        ' gives 0 and 4). The other 30 come from the 36 characters via Int(Rnd()*36), which is 0
        ' to 35.
        For i As Integer = 1 To 32
            Select Case i
                Case 6
                    Letter = DateTime.Now.ToString("fff").Substring(0, 1)
                Case 21
                    Letter = DateTime.Now.ToString("fff").Substring(1, 1)
                Case Else
                    Letter = Characters.Substring(CInt(Int(Rnd() * Length)), 1)
            End Select

            Pw += Letter
        Next
        Return Pw
    End Function

    ''' <summary>
    ''' Html is ByRef, so the caller's variable is also replaced by the tag-free text;
    ''' "&lt;b&gt;Hi&lt;/b&gt;" becomes "Hi".
    ''' </summary>
    Function StripPattern(ByRef Html As Object) As String
        Html = Regex.Replace(CStr(Html), "<[^>]+>", "")
        Return CStr(Html)
    End Function

    Function GetUtf8Bytes(ByVal text As String) As Byte()
        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Return encoding.GetBytes(text)
    End Function

End Module
