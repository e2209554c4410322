<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSharePointSearchResult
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSharePointSearchResult))
        Me.lvw = New System.Windows.Forms.ListView()
        Me.imgDocIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.pan = New System.Windows.Forms.Panel()
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.imgDefault = New System.Windows.Forms.ImageList(Me.components)
        Me.pan.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvw
        '
        Me.lvw.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvw.Location = New System.Drawing.Point(0, 0)
        Me.lvw.Name = "lvw"
        Me.lvw.Size = New System.Drawing.Size(621, 396)
        Me.lvw.TabIndex = 1
        Me.lvw.UseCompatibleStateImageBehavior = False
        '
        'imgDocIcon
        '
        Me.imgDocIcon.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgDocIcon.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgDocIcon.TransparentColor = System.Drawing.Color.Transparent
        '
        'pan
        '
        Me.pan.Controls.Add(Me.cmdSearch)
        Me.pan.Controls.Add(Me.Label1)
        Me.pan.Controls.Add(Me.txtSearch)
        Me.pan.Controls.Add(Me.cmdCancel)
        Me.pan.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pan.Location = New System.Drawing.Point(0, 396)
        Me.pan.Name = "pan"
        Me.pan.Size = New System.Drawing.Size(621, 43)
        Me.pan.TabIndex = 3
        '
        'cmdSearch
        '
        Me.cmdSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSearch.Image = CType(resources.GetObject("cmdSearch.Image"), System.Drawing.Image)
        Me.cmdSearch.Location = New System.Drawing.Point(432, 10)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(31, 23)
        Me.cmdSearch.TabIndex = 3
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Suche"
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch.Location = New System.Drawing.Point(56, 12)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(376, 20)
        Me.txtSearch.TabIndex = 1
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(523, 9)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(86, 24)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "S&chliessen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'imgDefault
        '
        Me.imgDefault.ImageStream = CType(resources.GetObject("imgDefault.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgDefault.TransparentColor = System.Drawing.Color.Transparent
        Me.imgDefault.Images.SetKeyName(0, "ICGEN.GIF")
        '
        'frmSharePointSearchResult
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(621, 439)
        Me.Controls.Add(Me.lvw)
        Me.Controls.Add(Me.pan)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSharePointSearchResult"
        Me.Text = "Suchergebnis"
        Me.pan.ResumeLayout(False)
        Me.pan.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lvw As System.Windows.Forms.ListView
    Friend WithEvents imgDocIcon As System.Windows.Forms.ImageList
    Friend WithEvents pan As System.Windows.Forms.Panel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents imgDefault As System.Windows.Forms.ImageList
End Class
