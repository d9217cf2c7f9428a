<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AttachmentSelect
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AttachmentSelect))
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lstAttachments = New System.Windows.Forms.ListBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.lstEmailAttachments = New System.Windows.Forms.TreeView()
        Me.ilTypes = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(12, 9)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(39, 13)
        Me.lblDescription.TabIndex = 0
        Me.lblDescription.Text = "Label1"
        '
        'lstAttachments
        '
        Me.lstAttachments.FormattingEnabled = True
        Me.lstAttachments.Location = New System.Drawing.Point(12, 25)
        Me.lstAttachments.Name = "lstAttachments"
        Me.lstAttachments.Size = New System.Drawing.Size(436, 407)
        Me.lstAttachments.TabIndex = 1
        Me.lstAttachments.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(357, 438)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(91, 27)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "[[[annuleer]]]"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(12, 438)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 27)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Text = "[[[ok]]]"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'lstEmailAttachments
        '
        Me.lstEmailAttachments.ImageIndex = 0
        Me.lstEmailAttachments.ImageList = Me.ilTypes
        Me.lstEmailAttachments.Location = New System.Drawing.Point(12, 25)
        Me.lstEmailAttachments.Name = "lstEmailAttachments"
        Me.lstEmailAttachments.SelectedImageIndex = 0
        Me.lstEmailAttachments.ShowPlusMinus = False
        Me.lstEmailAttachments.Size = New System.Drawing.Size(436, 407)
        Me.lstEmailAttachments.TabIndex = 4
        '
        'ilTypes
        '
        Me.ilTypes.ImageStream = CType(resources.GetObject("ilTypes.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilTypes.TransparentColor = System.Drawing.Color.Transparent
        Me.ilTypes.Images.SetKeyName(0, "")
        Me.ilTypes.Images.SetKeyName(1, "")
        '
        'AttachmentSelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 472)
        Me.Controls.Add(Me.lstEmailAttachments)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lstAttachments)
        Me.Controls.Add(Me.lblDescription)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AttachmentSelect"
        Me.Text = "Selecteer bijlage"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lstAttachments As System.Windows.Forms.ListBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents lstEmailAttachments As System.Windows.Forms.TreeView
    Friend WithEvents ilTypes As System.Windows.Forms.ImageList
End Class
