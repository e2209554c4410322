Partial Class SharePointTaxonomy
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang zum Bereinigen der Komponentenliste.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SharePointTaxonomy))
        Me.cmd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmd.Image = CType(resources.GetObject("cmd.Image"), System.Drawing.Image)
        Me.cmd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmd.Location = New System.Drawing.Point(0, 0)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(20, 20)
        Me.cmd.TabIndex = 0
        Me.cmd.UseVisualStyleBackColor = True
        '
        'SharePointTaxonomy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmd)
        Me.Name = "SharePointTaxonomy"
        Me.Size = New System.Drawing.Size(20, 20)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmd As System.Windows.Forms.Button

End Class
