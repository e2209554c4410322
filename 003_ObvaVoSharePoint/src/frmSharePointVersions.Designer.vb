<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Runtime.InteropServices.ComVisible(False)> _
Partial Class frmSharePointVersions
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSharePointVersions))
    Me.lvw = New System.Windows.Forms.ListView()
    Me.pan = New System.Windows.Forms.Panel()
    Me.cmdCancel = New System.Windows.Forms.Button()
    Me.imgIcon = New System.Windows.Forms.ImageList(Me.components)
    Me.pan.SuspendLayout()
    Me.SuspendLayout()
    '
    'lvw
    '
    Me.lvw.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lvw.Location = New System.Drawing.Point(0, 0)
    Me.lvw.Name = "lvw"
    Me.lvw.Size = New System.Drawing.Size(640, 326)
    Me.lvw.TabIndex = 0
    Me.lvw.UseCompatibleStateImageBehavior = False
    '
    'pan
    '
    Me.pan.Controls.Add(Me.cmdCancel)
    Me.pan.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pan.Location = New System.Drawing.Point(0, 326)
    Me.pan.Name = "pan"
    Me.pan.Size = New System.Drawing.Size(640, 43)
    Me.pan.TabIndex = 2
    '
    'cmdCancel
    '
    Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(542, 6)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(86, 24)
    Me.cmdCancel.TabIndex = 0
    Me.cmdCancel.Text = "S&chliessen"
    Me.cmdCancel.UseVisualStyleBackColor = True
    '
    'imgIcon
    '
    Me.imgIcon.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
    Me.imgIcon.ImageSize = New System.Drawing.Size(16, 16)
    Me.imgIcon.TransparentColor = System.Drawing.Color.Transparent
    '
    'frmSharePointVersions
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(640, 369)
    Me.Controls.Add(Me.lvw)
    Me.Controls.Add(Me.pan)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "frmSharePointVersions"
    Me.Text = "Versionsverlauf"
    Me.pan.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lvw As System.Windows.Forms.ListView
  Friend WithEvents pan As System.Windows.Forms.Panel
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
  Friend WithEvents imgIcon As System.Windows.Forms.ImageList
End Class
