Imports System.Reflection

''' <summary>
''' Closes the message boxes and input dialogs that the code under test opens, as a person would,
''' and keeps (and prints) the text that each one showed. An input dialog gets Answer typed in first.
''' </summary>
Friend NotInheritable Class Dialogs
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Public Answer As String
    Private WithEvents Poll As New Timer With {.Interval = 50, .Enabled = True}

    Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Poll.Tick
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray
            Dim message As FieldInfo = open.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If message IsNot Nothing Then
                Record(CStr(message.GetValue(open)))
                open.Close()
            ElseIf TypeOf open Is InputDialog Then
                Record(DirectCast(open, InputDialog).Result)
                If Answer IsNot Nothing Then DirectCast(open, InputDialog).Dateiauswaehlen.Text = Answer
                open.Close()
            End If
        Next
    End Sub

    Private Sub Record(ByVal text As String)
        Shown.Add(text)
        Console.WriteLine("dialog: " & text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Poll.Dispose()
    End Sub
End Class

Friend Module Fixtures

    ''' <summary>
    ''' MainForm as the program makes it: the default instance in My.Forms.
    ''' </summary>
    ReadOnly Property ProgramMainForm As MainForm
        Get
            Return Global.WindowsApplication1.My.MyProject.Forms.MainForm
        End Get
    End Property

    ''' <summary>
    ''' A new base folder whose Drivers\Vertical names the database file.
    ''' </summary>
    Function MakeBase(ByVal database As String) As String
        Dim base As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString) & "/"
        Directory.CreateDirectory(base & "Drivers")
        File.WriteAllText(base & "Drivers/Vertical", "[Vertical]" & vbLf & "Database=" & database & vbLf)
        Return base
    End Function

    ''' <summary>
    ''' The Access file shared/sample.mdb in a folder above the tests.
    ''' </summary>
    Function SampleDatabase() As String
        Dim folder As DirectoryInfo = New FileInfo(GetType(Fixtures).Assembly.Location).Directory
        While Not File.Exists(Path.Combine(folder.FullName, "shared", "sample.mdb"))
            folder = folder.Parent
        End While
        Return Path.Combine(folder.FullName, "shared", "sample.mdb")
    End Function

End Module

''' <summary>
''' The child process of MainFormTests.AnEmptyArgumentEndsTheProcessAfterItsMessage: End stops the
''' whole process, so HandleCommandLine runs here.
''' </summary>
Module ChildProcess
    Sub Main()
        Using dialogs As New Dialogs
            ProgramMainForm.HandleCommandLine(String.Empty)
        End Using
        Console.WriteLine("HandleCommandLine returned")
    End Sub
End Module
