<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Me.btOk = New System.Windows.Forms.Button
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.lblExeRegVersion = New System.Windows.Forms.Label
        Me.lblExeDbVersion = New System.Windows.Forms.Label
        Me.txtExeRegVersion = New System.Windows.Forms.TextBox
        Me.txtExeDbVersion = New System.Windows.Forms.TextBox
        Me.txtLocalFile = New System.Windows.Forms.TextBox
        Me.lblLocalFile = New System.Windows.Forms.Label
        Me.lblWebFile = New System.Windows.Forms.Label
        Me.txtWebFile = New System.Windows.Forms.TextBox
        Me.txtInfo = New System.Windows.Forms.TextBox
        Me.lblexeMinVersion = New System.Windows.Forms.Label
        Me.btCancel = New System.Windows.Forms.Button
        Me.txtexeMinVersion = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'btOk
        '
        Me.btOk.Location = New System.Drawing.Point(430, 167)
        Me.btOk.Name = "btOk"
        Me.btOk.Size = New System.Drawing.Size(127, 23)
        Me.btOk.TabIndex = 0
        Me.btOk.Text = "&Update"
        Me.btOk.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 138)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(545, 23)
        Me.ProgressBar1.TabIndex = 1
        '
        'lblExeRegVersion
        '
        Me.lblExeRegVersion.AutoSize = True
        Me.lblExeRegVersion.Location = New System.Drawing.Point(12, 11)
        Me.lblExeRegVersion.Name = "lblExeRegVersion"
        Me.lblExeRegVersion.Size = New System.Drawing.Size(130, 13)
        Me.lblExeRegVersion.TabIndex = 4
        Me.lblExeRegVersion.Text = "Miridor Installed Version :"
        '
        'lblExeDbVersion
        '
        Me.lblExeDbVersion.AutoSize = True
        Me.lblExeDbVersion.Location = New System.Drawing.Point(12, 61)
        Me.lblExeDbVersion.Name = "lblExeDbVersion"
        Me.lblExeDbVersion.Size = New System.Drawing.Size(113, 13)
        Me.lblExeDbVersion.TabIndex = 5
        Me.lblExeDbVersion.Text = "Miridor New Version :"
        '
        'txtExeRegVersion
        '
        Me.txtExeRegVersion.BackColor = System.Drawing.Color.White
        Me.txtExeRegVersion.Location = New System.Drawing.Point(155, 8)
        Me.txtExeRegVersion.Name = "txtExeRegVersion"
        Me.txtExeRegVersion.ReadOnly = True
        Me.txtExeRegVersion.Size = New System.Drawing.Size(54, 20)
        Me.txtExeRegVersion.TabIndex = 7
        Me.txtExeRegVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtExeDbVersion
        '
        Me.txtExeDbVersion.BackColor = System.Drawing.Color.White
        Me.txtExeDbVersion.Location = New System.Drawing.Point(155, 58)
        Me.txtExeDbVersion.Name = "txtExeDbVersion"
        Me.txtExeDbVersion.ReadOnly = True
        Me.txtExeDbVersion.Size = New System.Drawing.Size(54, 20)
        Me.txtExeDbVersion.TabIndex = 8
        Me.txtExeDbVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLocalFile
        '
        Me.txtLocalFile.BackColor = System.Drawing.Color.White
        Me.txtLocalFile.Location = New System.Drawing.Point(155, 108)
        Me.txtLocalFile.Name = "txtLocalFile"
        Me.txtLocalFile.ReadOnly = True
        Me.txtLocalFile.Size = New System.Drawing.Size(402, 20)
        Me.txtLocalFile.TabIndex = 9
        '
        'lblLocalFile
        '
        Me.lblLocalFile.AutoSize = True
        Me.lblLocalFile.Location = New System.Drawing.Point(12, 111)
        Me.lblLocalFile.Name = "lblLocalFile"
        Me.lblLocalFile.Size = New System.Drawing.Size(136, 13)
        Me.lblLocalFile.TabIndex = 10
        Me.lblLocalFile.Text = "Miridor Local Update File :"
        '
        'lblWebFile
        '
        Me.lblWebFile.AutoSize = True
        Me.lblWebFile.Location = New System.Drawing.Point(12, 86)
        Me.lblWebFile.Name = "lblWebFile"
        Me.lblWebFile.Size = New System.Drawing.Size(133, 13)
        Me.lblWebFile.TabIndex = 11
        Me.lblWebFile.Text = "Miridor Web Update File :"
        '
        'txtWebFile
        '
        Me.txtWebFile.BackColor = System.Drawing.Color.White
        Me.txtWebFile.Location = New System.Drawing.Point(155, 83)
        Me.txtWebFile.Name = "txtWebFile"
        Me.txtWebFile.ReadOnly = True
        Me.txtWebFile.Size = New System.Drawing.Size(402, 20)
        Me.txtWebFile.TabIndex = 12
        '
        'txtInfo
        '
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Control
        Me.txtInfo.Location = New System.Drawing.Point(215, 8)
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.Size = New System.Drawing.Size(341, 71)
        Me.txtInfo.TabIndex = 13
        Me.txtInfo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblexeMinVersion
        '
        Me.lblexeMinVersion.AutoSize = True
        Me.lblexeMinVersion.Location = New System.Drawing.Point(12, 36)
        Me.lblexeMinVersion.Name = "lblexeMinVersion"
        Me.lblexeMinVersion.Size = New System.Drawing.Size(132, 13)
        Me.lblexeMinVersion.TabIndex = 14
        Me.lblexeMinVersion.Text = "Miridor Minimum Version :"
        '
        'btCancel
        '
        Me.btCancel.Location = New System.Drawing.Point(297, 167)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(127, 23)
        Me.btCancel.TabIndex = 16
        Me.btCancel.Text = "&Skip"
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'txtexeMinVersion
        '
        Me.txtexeMinVersion.BackColor = System.Drawing.Color.White
        Me.txtexeMinVersion.Location = New System.Drawing.Point(155, 33)
        Me.txtexeMinVersion.Name = "txtexeMinVersion"
        Me.txtexeMinVersion.ReadOnly = True
        Me.txtexeMinVersion.Size = New System.Drawing.Size(54, 20)
        Me.txtexeMinVersion.TabIndex = 17
        Me.txtexeMinVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frmUpdate
        '
        Me.AcceptButton = Me.btOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(566, 200)
        Me.Controls.Add(Me.txtexeMinVersion)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.lblexeMinVersion)
        Me.Controls.Add(Me.txtWebFile)
        Me.Controls.Add(Me.lblWebFile)
        Me.Controls.Add(Me.lblLocalFile)
        Me.Controls.Add(Me.txtLocalFile)
        Me.Controls.Add(Me.txtExeDbVersion)
        Me.Controls.Add(Me.txtExeRegVersion)
        Me.Controls.Add(Me.lblExeDbVersion)
        Me.Controls.Add(Me.lblExeRegVersion)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btOk)
        Me.Controls.Add(Me.txtInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Miridor Update"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btOk As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblExeRegVersion As System.Windows.Forms.Label
    Friend WithEvents lblExeDbVersion As System.Windows.Forms.Label
    Friend WithEvents txtExeRegVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtExeDbVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtLocalFile As System.Windows.Forms.TextBox
    Friend WithEvents lblLocalFile As System.Windows.Forms.Label
    Friend WithEvents lblWebFile As System.Windows.Forms.Label
    Friend WithEvents txtWebFile As System.Windows.Forms.TextBox
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox
    Friend WithEvents lblexeMinVersion As System.Windows.Forms.Label
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents txtexeMinVersion As System.Windows.Forms.TextBox

End Class
