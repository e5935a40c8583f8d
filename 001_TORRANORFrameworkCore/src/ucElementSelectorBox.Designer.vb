<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucElementSelectorBox
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ehElementSelectorBox = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'ehElementSelectorBox
        '
        Me.ehElementSelectorBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ehElementSelectorBox.Location = New System.Drawing.Point(0, 0)
        Me.ehElementSelectorBox.Name = "ehElementSelectorBox"
        Me.ehElementSelectorBox.Size = New System.Drawing.Size(368, 35)
        Me.ehElementSelectorBox.TabIndex = 0
        Me.ehElementSelectorBox.Text = "ElementHost1"
        Me.ehElementSelectorBox.Child = Nothing
        '
        'ucElementSelectorBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ehElementSelectorBox)
        Me.Name = "ucElementSelectorBox"
        Me.Size = New System.Drawing.Size(368, 35)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ehElementSelectorBox As System.Windows.Forms.Integration.ElementHost

End Class
