''' <summary>
''' Drives MainForm through base folders from MakeBase, whose INI names either the sample database
''' or a missing file, while Dialogs answers and records every message box and input dialog. Some
''' tests use the default instance from My.Forms, as the program does. The empty-argument case runs
''' in a child process.
''' </summary>
Public Class MainFormTests

    <Fact>
    Public Sub ConnectsToTheDatabaseThatTheIniNames()
        Dim form As New MainForm

        Assert.True(form.ConnectToServer(MakeBase(SampleDatabase)))
        Assert.Equal(ConnectionState.Open, form.Connection.State)
        form.CloseConnection()
    End Sub

    <Fact>
    Public Sub AMissingDatabaseFailsAfterItsMessage()
        Using dialogs As New Dialogs
            Assert.False(New MainForm().ConnectToServer(MakeBase("/nowhere/missing.mdb")))

            Assert.Equal({"Messageserver damaged! Programm restart couldn't fix it!"}, dialogs.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub RecordZeroSendsNothingAndIsLoggedWhenDebugIsOn()
        Dim folder As String = MakeBase(SampleDatabase)
        Dim before As String = Environment.CurrentDirectory
        ' Debug and the current directory are changed only for this call and restored in Finally,
        ' because both belong to the whole process. The log is expected in that directory, named
        ' after today's date.
        Environment.CurrentDirectory = folder
        Global.WindowsApplication1.My.Settings.debug = True
        Try
            Using dialogs As New Dialogs
                Call New MainForm().HandleCommandLine(folder & "|0|Mode|2")

                Assert.Equal({"Database Path not correct. Check DBSystem.ini."}, dialogs.Shown)
            End Using
        Finally
            Global.WindowsApplication1.My.Settings.debug = False
            Environment.CurrentDirectory = before
        End Try

        Dim log As String = File.ReadAllText(Path.Combine(folder, String.Format("logfile_{0}.log", Date.Today.ToString("dd_MM_yyyy"))))
        Assert.EndsWith(" DbPath not correct. No mails to send." & vbCrLf, log)
    End Sub

    <Fact>
    Public Sub AnEmptyArgumentEndsTheProcessAfterItsMessage()
        ' The test assembly is run under mono, so ChildProcess.Main makes the call and the
        ' recorded dialog text reaches this output. The absent last line shows that the process
        ' ended inside HandleCommandLine.
        Dim child As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(MainFormTests).Assembly.Location & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = child.StandardOutput.ReadToEnd
        child.WaitForExit()

        Assert.Contains("dialog: No user or parameter to start.", output)
        Assert.DoesNotContain("HandleCommandLine returned", output)
    End Sub

    <Fact>
    Public Sub ComposeModeOpensTheMailForReview()
        Using dialogs As New Dialogs
            ProgramMainForm.HandleCommandLine(MakeBase(SampleDatabase) & "|1|Compose|2")
        End Using

        ' Single needs exactly one ComposeForm left open after the call returns, and closing it
        ' keeps it out of the later tests that use the default MainForm.
        Dim compose As ComposeForm = Application.OpenForms.OfType(Of ComposeForm).Single
        Assert.True(compose.Visible)
        compose.Close()
    End Sub

    <Fact>
    Public Sub ACountOfOneAsksForTheExportPathWhateverTheMode()
        Dim base As String = MakeBase(SampleDatabase)

        Using dialogs As New Dialogs With {.Answer = base & "export.eml"}
            ProgramMainForm.HandleCommandLine(base & "|7|Outlook|1")

            Assert.Contains(base & "7.eml", dialogs.Shown)
        End Using
    End Sub

End Class
