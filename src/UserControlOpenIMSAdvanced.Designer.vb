<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserControlOpenIMSAdvanced
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.ButtonTop = New System.Windows.Forms.Button()
        Me.ButtonBottom = New System.Windows.Forms.Button()
        Me.PanelCenterAlg = New System.Windows.Forms.Panel()
        Me.LabelNoCaseAlg = New System.Windows.Forms.Label()
        Me.TreeViewAlg = New System.Windows.Forms.TreeView()
        Me.PanelCenterSpec = New System.Windows.Forms.Panel()
        Me.LabelNoCaseSpec = New System.Windows.Forms.Label()
        Me.TreeViewSpec = New System.Windows.Forms.TreeView()
        Me.PanelInfo = New System.Windows.Forms.Panel()
        Me.SingleRegistration = New System.Windows.Forms.Button()
        Me.PanelButtons = New System.Windows.Forms.Panel()
        Me.PanelActivePanelText = New System.Windows.Forms.Panel()
        Me.LabelActivePanel = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PanelCenterAlg.SuspendLayout()
        Me.PanelCenterSpec.SuspendLayout()
        Me.PanelInfo.SuspendLayout()
        Me.PanelButtons.SuspendLayout()
        Me.PanelActivePanelText.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonTop
        '
        Me.ButtonTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(66, Byte), Integer), CType(CType(53, Byte), Integer))
        Me.ButtonTop.Dock = System.Windows.Forms.DockStyle.Left
        Me.ButtonTop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonTop.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonTop.ForeColor = System.Drawing.SystemColors.Control
        Me.ButtonTop.Location = New System.Drawing.Point(0, 0)
        Me.ButtonTop.Name = "ButtonTop"
        Me.ButtonTop.Size = New System.Drawing.Size(50, 48)
        Me.ButtonTop.TabIndex = 0
        Me.ButtonTop.Text = "Fa"
        Me.ButtonTop.UseVisualStyleBackColor = False
        '
        'ButtonBottom
        '
        Me.ButtonBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(56, Byte), Integer), CType(CType(111, Byte), Integer))
        Me.ButtonBottom.Dock = System.Windows.Forms.DockStyle.Left
        Me.ButtonBottom.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonBottom.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonBottom.ForeColor = System.Drawing.SystemColors.Control
        Me.ButtonBottom.Location = New System.Drawing.Point(50, 0)
        Me.ButtonBottom.Name = "ButtonBottom"
        Me.ButtonBottom.Size = New System.Drawing.Size(50, 48)
        Me.ButtonBottom.TabIndex = 1
        Me.ButtonBottom.Text = "Ac"
        Me.ButtonBottom.UseVisualStyleBackColor = False
        '
        'PanelCenterAlg
        '
        Me.PanelCenterAlg.Controls.Add(Me.LabelNoCaseAlg)
        Me.PanelCenterAlg.Controls.Add(Me.TreeViewAlg)
        Me.PanelCenterAlg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelCenterAlg.Location = New System.Drawing.Point(0, 48)
        Me.PanelCenterAlg.Name = "PanelCenterAlg"
        Me.PanelCenterAlg.Size = New System.Drawing.Size(150, 171)
        Me.PanelCenterAlg.TabIndex = 2
        '
        'LabelNoCaseAlg
        '
        Me.LabelNoCaseAlg.AutoSize = True
        Me.LabelNoCaseAlg.BackColor = System.Drawing.SystemColors.Window
        Me.LabelNoCaseAlg.Location = New System.Drawing.Point(23, 3)
        Me.LabelNoCaseAlg.Name = "LabelNoCaseAlg"
        Me.LabelNoCaseAlg.Size = New System.Drawing.Size(48, 13)
        Me.LabelNoCaseAlg.TabIndex = 3
        Me.LabelNoCaseAlg.Text = "LabelAlg"
        '
        'TreeViewAlg
        '
        Me.TreeViewAlg.AllowDrop = True
        Me.TreeViewAlg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeViewAlg.Location = New System.Drawing.Point(0, 0)
        Me.TreeViewAlg.Name = "TreeViewAlg"
        Me.TreeViewAlg.Size = New System.Drawing.Size(150, 171)
        Me.TreeViewAlg.TabIndex = 0
        '
        'PanelCenterSpec
        '
        Me.PanelCenterSpec.Controls.Add(Me.LabelNoCaseSpec)
        Me.PanelCenterSpec.Controls.Add(Me.TreeViewSpec)
        Me.PanelCenterSpec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelCenterSpec.Location = New System.Drawing.Point(0, 48)
        Me.PanelCenterSpec.Name = "PanelCenterSpec"
        Me.PanelCenterSpec.Size = New System.Drawing.Size(150, 171)
        Me.PanelCenterSpec.TabIndex = 3
        '
        'LabelNoCaseSpec
        '
        Me.LabelNoCaseSpec.AutoSize = True
        Me.LabelNoCaseSpec.BackColor = System.Drawing.SystemColors.Window
        Me.LabelNoCaseSpec.Location = New System.Drawing.Point(23, 3)
        Me.LabelNoCaseSpec.Name = "LabelNoCaseSpec"
        Me.LabelNoCaseSpec.Size = New System.Drawing.Size(58, 13)
        Me.LabelNoCaseSpec.TabIndex = 4
        Me.LabelNoCaseSpec.Text = "LabelSpec"
        '
        'TreeViewSpec
        '
        Me.TreeViewSpec.AllowDrop = True
        Me.TreeViewSpec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeViewSpec.Location = New System.Drawing.Point(0, 0)
        Me.TreeViewSpec.Name = "TreeViewSpec"
        Me.TreeViewSpec.Size = New System.Drawing.Size(150, 171)
        Me.TreeViewSpec.TabIndex = 1
        '
        'PanelInfo
        '
        Me.PanelInfo.BackColor = System.Drawing.SystemColors.Window
        Me.PanelInfo.Controls.Add(Me.SingleRegistration)
        Me.PanelInfo.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelInfo.Location = New System.Drawing.Point(0, 219)
        Me.PanelInfo.Name = "PanelInfo"
        Me.PanelInfo.Size = New System.Drawing.Size(150, 40)
        Me.PanelInfo.TabIndex = 0
        '
        'SingleRegistration
        '
        Me.SingleRegistration.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.SingleRegistration.AutoSize = True
        Me.SingleRegistration.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.SingleRegistration.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.SingleRegistration.FlatAppearance.BorderSize = 0
        Me.SingleRegistration.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SingleRegistration.ForeColor = System.Drawing.SystemColors.Control
        Me.SingleRegistration.Location = New System.Drawing.Point(4, 3)
        Me.SingleRegistration.Name = "SingleRegistration"
        Me.SingleRegistration.Size = New System.Drawing.Size(155, 35)
        Me.SingleRegistration.TabIndex = 0
        Me.SingleRegistration.Text = "Single registration"
        Me.SingleRegistration.UseVisualStyleBackColor = False
        Me.SingleRegistration.Visible = False
        '
        'PanelButtons
        '
        Me.PanelButtons.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PanelButtons.Controls.Add(Me.PanelActivePanelText)
        Me.PanelButtons.Controls.Add(Me.ButtonBottom)
        Me.PanelButtons.Controls.Add(Me.ButtonTop)
        Me.PanelButtons.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelButtons.Location = New System.Drawing.Point(0, 0)
        Me.PanelButtons.Name = "PanelButtons"
        Me.PanelButtons.Size = New System.Drawing.Size(150, 48)
        Me.PanelButtons.TabIndex = 2
        '
        'PanelActivePanelText
        '
        Me.PanelActivePanelText.Controls.Add(Me.LabelActivePanel)
        Me.PanelActivePanelText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelActivePanelText.Location = New System.Drawing.Point(100, 0)
        Me.PanelActivePanelText.Name = "PanelActivePanelText"
        Me.PanelActivePanelText.Size = New System.Drawing.Size(50, 48)
        Me.PanelActivePanelText.TabIndex = 3
        '
        'LabelActivePanel
        '
        Me.LabelActivePanel.AutoSize = True
        Me.LabelActivePanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelActivePanel.Location = New System.Drawing.Point(3, 13)
        Me.LabelActivePanel.Name = "LabelActivePanel"
        Me.LabelActivePanel.Size = New System.Drawing.Size(57, 17)
        Me.LabelActivePanel.TabIndex = 2
        Me.LabelActivePanel.Text = "Label1"
        Me.LabelActivePanel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Timer1
        '
        '
        'UserControlOpenIMSAdvanced
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PanelCenterSpec)
        Me.Controls.Add(Me.PanelCenterAlg)
        Me.Controls.Add(Me.PanelButtons)
        Me.Controls.Add(Me.PanelInfo)
        Me.Name = "UserControlOpenIMSAdvanced"
        Me.Size = New System.Drawing.Size(150, 259)
        Me.PanelCenterAlg.ResumeLayout(False)
        Me.PanelCenterAlg.PerformLayout()
        Me.PanelCenterSpec.ResumeLayout(False)
        Me.PanelCenterSpec.PerformLayout()
        Me.PanelInfo.ResumeLayout(False)
        Me.PanelInfo.PerformLayout()
        Me.PanelButtons.ResumeLayout(False)
        Me.PanelActivePanelText.ResumeLayout(False)
        Me.PanelActivePanelText.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonTop As System.Windows.Forms.Button
    Friend WithEvents ButtonBottom As System.Windows.Forms.Button
    Friend WithEvents PanelCenterAlg As System.Windows.Forms.Panel
    Friend WithEvents PanelCenterSpec As System.Windows.Forms.Panel
    Friend WithEvents TreeViewSpec As System.Windows.Forms.TreeView
    Friend WithEvents PanelInfo As System.Windows.Forms.Panel
    Friend WithEvents TreeViewAlg As System.Windows.Forms.TreeView
    Friend WithEvents SingleRegistration As System.Windows.Forms.Button
    Friend WithEvents PanelButtons As System.Windows.Forms.Panel
    Friend WithEvents LabelActivePanel As System.Windows.Forms.Label
    Friend WithEvents PanelActivePanelText As System.Windows.Forms.Panel
    Friend WithEvents LabelNoCaseAlg As System.Windows.Forms.Label
    Friend WithEvents LabelNoCaseSpec As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
