<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputDialog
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
        Me.Dateiauswaehlen = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Dateiauswaehlen
        '
        Me.Dateiauswaehlen.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dateiauswaehlen.Location = New System.Drawing.Point(12, 12)
        Me.Dateiauswaehlen.Name = "Dateiauswaehlen"
        Me.Dateiauswaehlen.Size = New System.Drawing.Size(334, 21)
        Me.Dateiauswaehlen.TabIndex = 0
        '
        'InputDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 50)
        Me.Controls.Add(Me.Dateiauswaehlen)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dateiauswaehlen"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pfad eingeben und 'Enter Key' drücken "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Dateiauswaehlen As System.Windows.Forms.TextBox
End Class
