Public NotInheritable Class InputDialog
    Public Result, InitialText As String


    Public Sub New(ByVal DefaultText As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.InitialText = DefaultText

    End Sub

    ''' <summary>
    ''' Result is read on every close, so closing by any route returns the edited text.
    ''' </summary>
    Private Sub DatenUpdaten(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Result = Dateiauswaehlen.Text
    End Sub

    Private Sub InputDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dateiauswaehlen.Text = InitialText
        Me.Text = "Eingabe: " & InitialText
        ' Until the form closes, Result equals the initial text.
        Result = InitialText
    End Sub

    ''' <summary>
    ''' Enter closes the dialog, as its title asks.
    ''' </summary>
    Private Sub Dateiauswaehlen_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Dateiauswaehlen.KeyDown
        If e.KeyCode = Keys.Enter Then Close()
    End Sub

End Class
