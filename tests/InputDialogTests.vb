''' <summary>
''' Result gives the dialog's starting text while it is open, and the edited Dateiauswaehlen text
''' once it closes.
''' </summary>
Public Class InputDialogTests

    <Fact>
    Public Sub ReturnsTheInitialTextUntilItClosesThenTheEditedText()
        Dim dialog As New InputDialog("C:\Base\1.eml")
        dialog.Show()
        dialog.Dateiauswaehlen.Text = "/tmp/export.eml"

        Assert.Equal("C:\Base\1.eml", dialog.Result)
        dialog.Close()
        Assert.Equal("/tmp/export.eml", dialog.Result)
    End Sub

End Class
