<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComposeForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SenderText = New System.Windows.Forms.TextBox()
        Me.RecipientList = New System.Windows.Forms.ListBox()
        Me.SubjectText = New System.Windows.Forms.TextBox()
        Me.HtmlEditor = New SpiceLogic.WinHTMLEditor.WinForm.WinFormHtmlEditor()
        Me.AttachmentList = New System.Windows.Forms.ListBox()
        Me.SendButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'SenderText
        '
        Me.SenderText.Location = New System.Drawing.Point(12, 12)
        Me.SenderText.Name = "SenderText"
        Me.SenderText.ReadOnly = True
        Me.SenderText.Size = New System.Drawing.Size(600, 20)
        Me.SenderText.TabIndex = 0
        '
        'RecipientList
        '
        Me.RecipientList.Location = New System.Drawing.Point(12, 38)
        Me.RecipientList.Name = "RecipientList"
        Me.RecipientList.Size = New System.Drawing.Size(600, 56)
        Me.RecipientList.TabIndex = 1
        '
        'SubjectText
        '
        Me.SubjectText.Location = New System.Drawing.Point(12, 100)
        Me.SubjectText.Name = "SubjectText"
        Me.SubjectText.Size = New System.Drawing.Size(600, 20)
        Me.SubjectText.TabIndex = 2
        '
        'HtmlEditor
        '
        Me.HtmlEditor.Location = New System.Drawing.Point(12, 126)
        Me.HtmlEditor.Name = "HtmlEditor"
        Me.HtmlEditor.Size = New System.Drawing.Size(600, 300)
        Me.HtmlEditor.TabIndex = 3
        '
        'AttachmentList
        '
        Me.AttachmentList.Location = New System.Drawing.Point(12, 432)
        Me.AttachmentList.Name = "AttachmentList"
        Me.AttachmentList.Size = New System.Drawing.Size(600, 56)
        Me.AttachmentList.TabIndex = 4
        '
        'SendButton
        '
        Me.SendButton.Location = New System.Drawing.Point(537, 494)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(75, 23)
        Me.SendButton.TabIndex = 5
        Me.SendButton.Text = "Send"
        '
        'ComposeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 529)
        Me.Controls.Add(Me.SenderText)
        Me.Controls.Add(Me.RecipientList)
        Me.Controls.Add(Me.SubjectText)
        Me.Controls.Add(Me.HtmlEditor)
        Me.Controls.Add(Me.AttachmentList)
        Me.Controls.Add(Me.SendButton)
        Me.Name = "ComposeForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Mail"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SenderText As System.Windows.Forms.TextBox
    Friend WithEvents RecipientList As System.Windows.Forms.ListBox
    Friend WithEvents SubjectText As System.Windows.Forms.TextBox
    Friend WithEvents HtmlEditor As SpiceLogic.WinHTMLEditor.WinForm.WinFormHtmlEditor
    Friend WithEvents AttachmentList As System.Windows.Forms.ListBox
    Friend WithEvents SendButton As System.Windows.Forms.Button
End Class
