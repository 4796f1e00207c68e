' Opens an ODBC connection to an Access database whose path is read from an INI file under the
' given base folder. It then routes a pipe-separated command-line argument to export, mail-merge
' sending or an interactive compose window. Load connects first and calls HandleCommandLine only
' if that succeeds. HandleCommandLine shares the Connection field and uses currentBasePath to
' decide when to reconnect.
Imports System.Data.Odbc
Imports System.IO

Public NotInheritable Class MainForm
    Public Connection As New OdbcConnection
    Private logEnabled As Boolean = My.Settings.debug
    Private currentBasePath As String = String.Empty
    ''' <summary>
    ''' The file name has a relative path, logfile_dd_MM_yyyy.log, so log lines land in the current
    ''' working directory.
    ''' </summary>
    Private logfilename As String = String.Format("logfile_{0}.log", DateTime.Today.ToString("dd_MM_yyyy"))
    ''' <summary>
    ''' Test is true only when the INI read against the drive root of the application folder, such
    ''' as C:\, yields exactly "Test"; ConnectToServer then uses the driver that also opens .accdb
    ''' files.
    ''' </summary>
    Private Test As Boolean = (ConnectionStringFactory.ReadIniValue(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "\", "Vertical", "mkw32", "") = "Test")

    Public Sub New()

        Me.InitializeComponent()

    End Sub
    ''' <summary>
    ''' The argument is split on "|": field 0 is the base folder, 1 a record number, 2 a mode, 3 a
    ''' count. Fewer than four fields throw IndexOutOfRangeException, and a non-numeric field 1 or 3
    ''' throws InvalidCastException.
    ''' </summary>
    Public Sub HandleCommandLine(ByVal argument As String)

        ' An empty argument becomes fixed sample arguments for one specific user name; for any
        ' other user a message is shown and End stops the whole application.
        If argument.Length = 0 Then
            If System.Windows.Forms.SystemInformation.UserName = "devuser" Then
                argument = "DevSampleArgs"
                MsgBox("Dev:" & argument)
            Else
                MsgBox("No user or parameter to start.")
                End
            End If
        End If

        If argument.Length > 0 Then

            Dim fields() As String = argument.Split("|".ToCharArray())
            Dim BasePath As String = fields(0)
            Dim RecordId As Long = CLng(fields(1))
            Dim Mode As String = fields(2)
            Dim iAnzahlMails As Integer = CInt(fields(3))

            ' A new base folder always reopens the connection; the same one reconnects only when it
            ' is closed or broken.
            If currentBasePath <> BasePath Then

                ' currentBasePath starts empty, so the first call after Load always takes this
                ' branch and reopens the connection Load just opened.
                currentBasePath = BasePath

                If Connection.State = ConnectionState.Open Then
                    CloseConnection()
                End If

                ConnectToServer(currentBasePath)

            Else
                If Connection.State = ConnectionState.Closed Or Connection.State = ConnectionState.Broken Then
                    ConnectToServer(currentBasePath)
                End If
            End If

            ' A record number of zero or less is reported as a bad database path and optionally
            ' logged; nothing is sent.
            If Not RecordId > 0 Then
                MsgBox("Database Path not correct. Check DBSystem.ini.")
                If logEnabled Then

                    File.AppendAllText(logfilename, DateTime.Now.ToString + " " + "DbPath not correct. No mails to send." + vbCrLf)

                End If

            Else
                ' A count of exactly 1 exports; otherwise Mode "Outlook" sends through MailMerge
                ' and any other mode opens ComposeForm. For example, "C:\Base\|42|Outlook|3"
                ' reaches MailMerge with record 42.
                If iAnzahlMails = 1 Then
                    Dim exporter As New ExportForm

                    exporter.ExportMessage(BasePath, RecordId)
                Else
                    If Mode = "Outlook" Then

                        Dim merge As New MailMerge(BasePath, RecordId, Connection)
                        merge.SendMail(My.Settings.Send)

                    Else
                        Dim compose As New ComposeForm

                        compose.LoadMessage(BasePath, RecordId, Connection)
                        compose.Show()

                    End If

                End If

            End If
        End If

    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim argument As String = Command()

        If argument.Length = 0 Then
            If System.Windows.Forms.SystemInformation.UserName = "devuser" Then argument = "DevSampleArgs"
        End If

        Dim fields() As String = argument.Split("|".ToCharArray())
        Dim BasePath As String = fields(0)
        ' Shrinks the form to 1 by 1 pixels so the window barely shows while the work runs.
        Me.Width = 1
        Me.Height = 1

        If ConnectToServer(BasePath) Then
            HandleCommandLine(argument)
        End If
    End Sub
    'Database opening
    Public Function ConnectToServer(ByVal BasePath As String) As Boolean

        Const Conn_Pass As String = "<db-password>"
        Dim dbPath As String
        Dim Conn_Name As String = "Verticalser"
        Dim Provider_Type_Version As String = "{Microsoft Access Driver (*.mdb)}"
        Dim successful As Boolean = False

        ' Test mode swaps in the driver that also accepts .accdb databases.
        If Test Then Provider_Type_Version = "{Microsoft Access Driver (*.mdb, *.accdb)}"

        dbPath = ConnectionStringFactory.ReadIniValue(BasePath & "Drivers\Vertical", "Vertical", "Database", "{Microsoft Access Driver (*.mdb, *.accdb)}")

        Connection.ConnectionString = "DBQ=" & dbPath & ";DRIVER=" & Provider_Type_Version & ";UID=;PASSWORD=" & Conn_Pass & ";SERVER=" & Conn_Name & ";"

        Dim i As Integer
        ' i starts at 0, so the loop makes up to nine Open attempts and stops at the first
        ' success; each exception is swallowed, and only the final outcome is reported.
        While i <= 8 And Not successful
            i += 1
            Try

                Connection.Open()
                successful = True
            Catch ex As Exception
                successful = False
            End Try
        End While

        If Not successful Then
            MessageBox.Show("Messageserver damaged! Programm restart couldn't fix it!", "Connection failed - " & dbPath)

        End If

        Return successful

    End Function
    Public Sub CloseConnection()
        Connection.Close()
        Connection.Dispose()

    End Sub
End Class
