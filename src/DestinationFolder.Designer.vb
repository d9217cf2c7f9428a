<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DestinationFolder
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
        Me.lblRecent = New System.Windows.Forms.Label()
        Me.lstRecentFolders = New System.Windows.Forms.ListBox()
        Me.lblFavorites = New System.Windows.Forms.Label()
        Me.tvFolders = New System.Windows.Forms.TreeView()
        Me.lblSelected = New System.Windows.Forms.Label()
        Me.lblNewFolder = New System.Windows.Forms.Label()
        Me.txtNewFolder = New System.Windows.Forms.TextBox()
        Me.btnNewFolder = New System.Windows.Forms.Button()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cboMode = New System.Windows.Forms.ComboBox()
        Me.grpAttachments = New System.Windows.Forms.GroupBox()
        Me.clbAttachments = New System.Windows.Forms.CheckedListBox()
        Me.lblAttachmentName = New System.Windows.Forms.Label()
        Me.txtAttachmentName = New System.Windows.Forms.TextBox()
        Me.lblCategory = New System.Windows.Forms.Label()
        Me.cboCategory = New System.Windows.Forms.ComboBox()
        Me.pnlFields = New System.Windows.Forms.Panel()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpAttachments.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblRecent
        '
        Me.lblRecent.AutoSize = True
        Me.lblRecent.Location = New System.Drawing.Point(12, 9)
        Me.lblRecent.Name = "lblRecent"
        Me.lblRecent.TabIndex = 0
        '
        'lstRecentFolders
        '
        Me.lstRecentFolders.Location = New System.Drawing.Point(12, 25)
        Me.lstRecentFolders.Name = "lstRecentFolders"
        Me.lstRecentFolders.Size = New System.Drawing.Size(260, 160)
        Me.lstRecentFolders.TabIndex = 1
        '
        'lblFavorites
        '
        Me.lblFavorites.AutoSize = True
        Me.lblFavorites.Location = New System.Drawing.Point(288, 9)
        Me.lblFavorites.Name = "lblFavorites"
        Me.lblFavorites.TabIndex = 2
        '
        'tvFolders
        '
        Me.tvFolders.HideSelection = False
        Me.tvFolders.Location = New System.Drawing.Point(288, 25)
        Me.tvFolders.Name = "tvFolders"
        Me.tvFolders.Size = New System.Drawing.Size(260, 160)
        Me.tvFolders.TabIndex = 3
        '
        'lblSelected
        '
        Me.lblSelected.AutoSize = True
        Me.lblSelected.Location = New System.Drawing.Point(12, 192)
        Me.lblSelected.Name = "lblSelected"
        Me.lblSelected.TabIndex = 4
        '
        'lblNewFolder
        '
        Me.lblNewFolder.AutoSize = True
        Me.lblNewFolder.Location = New System.Drawing.Point(12, 220)
        Me.lblNewFolder.Name = "lblNewFolder"
        Me.lblNewFolder.TabIndex = 5
        '
        'txtNewFolder
        '
        Me.txtNewFolder.Location = New System.Drawing.Point(120, 217)
        Me.txtNewFolder.Name = "txtNewFolder"
        Me.txtNewFolder.Size = New System.Drawing.Size(300, 20)
        Me.txtNewFolder.TabIndex = 6
        '
        'btnNewFolder
        '
        Me.btnNewFolder.Location = New System.Drawing.Point(430, 214)
        Me.btnNewFolder.Name = "btnNewFolder"
        Me.btnNewFolder.Size = New System.Drawing.Size(118, 25)
        Me.btnNewFolder.TabIndex = 7
        Me.btnNewFolder.UseVisualStyleBackColor = True
        '
        'lblMode
        '
        Me.lblMode.AutoSize = True
        Me.lblMode.Location = New System.Drawing.Point(12, 252)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.TabIndex = 8
        '
        'cboMode
        '
        Me.cboMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMode.Location = New System.Drawing.Point(120, 249)
        Me.cboMode.Name = "cboMode"
        Me.cboMode.Size = New System.Drawing.Size(428, 21)
        Me.cboMode.TabIndex = 9
        '
        'grpAttachments
        '
        Me.grpAttachments.Controls.Add(Me.clbAttachments)
        Me.grpAttachments.Controls.Add(Me.lblAttachmentName)
        Me.grpAttachments.Controls.Add(Me.txtAttachmentName)
        Me.grpAttachments.Controls.Add(Me.lblCategory)
        Me.grpAttachments.Controls.Add(Me.cboCategory)
        Me.grpAttachments.Controls.Add(Me.pnlFields)
        Me.grpAttachments.Location = New System.Drawing.Point(12, 282)
        Me.grpAttachments.Name = "grpAttachments"
        Me.grpAttachments.Size = New System.Drawing.Size(536, 230)
        Me.grpAttachments.TabIndex = 10
        Me.grpAttachments.TabStop = False
        '
        'clbAttachments
        '
        Me.clbAttachments.CheckOnClick = True
        Me.clbAttachments.Location = New System.Drawing.Point(10, 20)
        Me.clbAttachments.Name = "clbAttachments"
        Me.clbAttachments.Size = New System.Drawing.Size(250, 199)
        Me.clbAttachments.TabIndex = 0
        '
        'lblAttachmentName
        '
        Me.lblAttachmentName.AutoSize = True
        Me.lblAttachmentName.Location = New System.Drawing.Point(270, 20)
        Me.lblAttachmentName.Name = "lblAttachmentName"
        Me.lblAttachmentName.TabIndex = 1
        '
        'txtAttachmentName
        '
        Me.txtAttachmentName.Location = New System.Drawing.Point(270, 36)
        Me.txtAttachmentName.Name = "txtAttachmentName"
        Me.txtAttachmentName.Size = New System.Drawing.Size(256, 20)
        Me.txtAttachmentName.TabIndex = 2
        '
        'lblCategory
        '
        Me.lblCategory.AutoSize = True
        Me.lblCategory.Location = New System.Drawing.Point(270, 62)
        Me.lblCategory.Name = "lblCategory"
        Me.lblCategory.TabIndex = 3
        '
        'cboCategory
        '
        Me.cboCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCategory.Location = New System.Drawing.Point(270, 78)
        Me.cboCategory.Name = "cboCategory"
        Me.cboCategory.Size = New System.Drawing.Size(256, 21)
        Me.cboCategory.TabIndex = 4
        '
        'pnlFields
        '
        Me.pnlFields.AutoScroll = True
        Me.pnlFields.Location = New System.Drawing.Point(270, 106)
        Me.pnlFields.Name = "pnlFields"
        Me.pnlFields.Size = New System.Drawing.Size(256, 113)
        Me.pnlFields.TabIndex = 5
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(12, 520)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 27)
        Me.btnOk.TabIndex = 11
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(457, 520)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(91, 27)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DestinationFolder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(560, 556)
        Me.Controls.Add(Me.lblRecent)
        Me.Controls.Add(Me.lstRecentFolders)
        Me.Controls.Add(Me.lblFavorites)
        Me.Controls.Add(Me.tvFolders)
        Me.Controls.Add(Me.lblSelected)
        Me.Controls.Add(Me.lblNewFolder)
        Me.Controls.Add(Me.txtNewFolder)
        Me.Controls.Add(Me.btnNewFolder)
        Me.Controls.Add(Me.lblMode)
        Me.Controls.Add(Me.cboMode)
        Me.Controls.Add(Me.grpAttachments)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DestinationFolder"
        Me.grpAttachments.ResumeLayout(False)
        Me.grpAttachments.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRecent As System.Windows.Forms.Label
    Friend WithEvents lstRecentFolders As System.Windows.Forms.ListBox
    Friend WithEvents lblFavorites As System.Windows.Forms.Label
    Friend WithEvents tvFolders As System.Windows.Forms.TreeView
    Friend WithEvents lblSelected As System.Windows.Forms.Label
    Friend WithEvents lblNewFolder As System.Windows.Forms.Label
    Friend WithEvents txtNewFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnNewFolder As System.Windows.Forms.Button
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents cboMode As System.Windows.Forms.ComboBox
    Friend WithEvents grpAttachments As System.Windows.Forms.GroupBox
    Friend WithEvents clbAttachments As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblAttachmentName As System.Windows.Forms.Label
    Friend WithEvents txtAttachmentName As System.Windows.Forms.TextBox
    Friend WithEvents lblCategory As System.Windows.Forms.Label
    Friend WithEvents cboCategory As System.Windows.Forms.ComboBox
    Friend WithEvents pnlFields As System.Windows.Forms.Panel
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
