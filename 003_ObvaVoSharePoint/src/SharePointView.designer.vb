<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SharePointView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SharePointView))
        Me.lvw = New System.Windows.Forms.ListView()
        Me.imgCntxMnu = New System.Windows.Forms.ImageList(Me.components)
        Me.imgDocIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.imgDefault = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout
        '
        'lvw
        '
        Me.lvw.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvw.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvw.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lvw.FullRowSelect = true
        Me.lvw.Location = New System.Drawing.Point(0, 0)
        Me.lvw.Name = "lvw"
        Me.lvw.Size = New System.Drawing.Size(387, 205)
        Me.lvw.TabIndex = 0
        Me.lvw.UseCompatibleStateImageBehavior = false
        Me.lvw.View = System.Windows.Forms.View.Details
        '
        'imgCntxMnu
        '
        Me.imgCntxMnu.ImageStream = CType(resources.GetObject("imgCntxMnu.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.imgCntxMnu.TransparentColor = System.Drawing.Color.Transparent
        Me.imgCntxMnu.Images.SetKeyName(0, "CHECKIN.GIF")
        Me.imgCntxMnu.Images.SetKeyName(1, "CHECKOUT.GIF")
        Me.imgCntxMnu.Images.SetKeyName(2, "UNCHKOUT.GIF")
        Me.imgCntxMnu.Images.SetKeyName(3, "VERSIONS.GIF")
        Me.imgCntxMnu.Images.SetKeyName(4, "DELITEM.GIF")
        Me.imgCntxMnu.Images.SetKeyName(5, "ADDDOC.PNG")
        Me.imgCntxMnu.Images.SetKeyName(6, "DOWNLOAD.PNG")
        Me.imgCntxMnu.Images.SetKeyName(7, "REFRESH.PNG")
        Me.imgCntxMnu.Images.SetKeyName(8, "PROPERTY.PNG")
        Me.imgCntxMnu.Images.SetKeyName(9, "RESTORE.GIF")
        Me.imgCntxMnu.Images.SetKeyName(10, "COLUMNS.PNG")
        Me.imgCntxMnu.Images.SetKeyName(11, "SAVE.GIF")
        Me.imgCntxMnu.Images.SetKeyName(12, "SEARCH.PNG")
        '
        'imgDocIcon
        '
        Me.imgDocIcon.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.imgDocIcon.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgDocIcon.TransparentColor = System.Drawing.Color.Transparent
        '
        'imgDefault
        '
        Me.imgDefault.ImageStream = CType(resources.GetObject("imgDefault.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.imgDefault.TransparentColor = System.Drawing.Color.Transparent
        Me.imgDefault.Images.SetKeyName(0, "ICGEN.GIF")
        Me.imgDefault.Images.SetKeyName(1, "checkoutoverlay.gif")
        '
        'SharePointView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = true
        Me.Controls.Add(Me.lvw)
        Me.Name = "SharePointView"
        Me.Size = New System.Drawing.Size(387, 205)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents lvw As System.Windows.Forms.ListView
    Friend WithEvents imgCntxMnu As System.Windows.Forms.ImageList
    Friend WithEvents imgDocIcon As System.Windows.Forms.ImageList
    Friend WithEvents imgDefault As System.Windows.Forms.ImageList
End Class
