Imports ISH.PlugInLib

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<PlugInInfo("Dynamic Data Object Extension", True)> _
Partial Class RBMain
    Inherits AbstractPlugInUC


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
        Me.host = New System.Windows.Forms.Integration.ElementHost()
        Me.wpfHost = New System.Windows.Forms.Integration.ElementHost()
        Me.AppSpaceSelector = New GarlaRen.AppSpacesSelector()
        Me.SuspendLayout()
        '
        'host
        '
        Me.host.Dock = System.Windows.Forms.DockStyle.Fill
        Me.host.Location = New System.Drawing.Point(0, 0)
        Me.host.Name = "host"
        Me.host.Size = New System.Drawing.Size(524, 424)
        Me.host.TabIndex = 0
        Me.host.Text = "ElementHost1"
        Me.host.Child = Nothing
        '
        'wpfHost
        '
        Me.wpfHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpfHost.Location = New System.Drawing.Point(0, 0)
        Me.wpfHost.Name = "wpfHost"
        Me.wpfHost.Size = New System.Drawing.Size(524, 424)
        Me.wpfHost.TabIndex = 3
        Me.wpfHost.Child = Me.AppSpaceSelector
        '
        'RBMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.wpfHost)
        Me.Controls.Add(Me.host)
        Me.Name = "RBMain"
        Me.Size = New System.Drawing.Size(524, 424)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents host As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents wpfHost As System.Windows.Forms.Integration.ElementHost
    Friend AppSpaceSelector As AppSpacesSelector
End Class
