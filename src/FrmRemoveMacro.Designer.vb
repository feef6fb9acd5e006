<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRemoveMacro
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmRemoveMacro))
        Me.Cmdremovemacro = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtFilename = New System.Windows.Forms.TextBox()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.CmdChonExcel = New System.Windows.Forms.Button()
        Me.ChkDoiTenFile = New System.Windows.Forms.CheckBox()
        Me.cmdhuybo = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.OptDuToan = New System.Windows.Forms.RadioButton()
        Me.OptExcel = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'Cmdremovemacro
        '
        Me.Cmdremovemacro.Enabled = False
        Me.Cmdremovemacro.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cmdremovemacro.Image = CType(resources.GetObject("Cmdremovemacro.Image"), System.Drawing.Image)
        Me.Cmdremovemacro.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Cmdremovemacro.Location = New System.Drawing.Point(236, 164)
        Me.Cmdremovemacro.Name = "Cmdremovemacro"
        Me.Cmdremovemacro.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.Cmdremovemacro.Size = New System.Drawing.Size(115, 26)
        Me.Cmdremovemacro.TabIndex = 3
        Me.Cmdremovemacro.Text = "&Gỡ bỏ Macro"
        Me.Cmdremovemacro.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Cmdremovemacro.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Cmdremovemacro.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 14)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Chọn tệp cần chuyển"
        '
        'TxtFilename
        '
        Me.TxtFilename.Location = New System.Drawing.Point(148, 69)
        Me.TxtFilename.Name = "TxtFilename"
        Me.TxtFilename.Size = New System.Drawing.Size(385, 22)
        Me.TxtFilename.TabIndex = 1
        '
        'LblStatus
        '
        Me.LblStatus.AutoSize = True
        Me.LblStatus.Location = New System.Drawing.Point(146, 124)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(40, 14)
        Me.LblStatus.TabIndex = 10
        Me.LblStatus.Text = "Ready"
        '
        'CmdChonExcel
        '
        Me.CmdChonExcel.Location = New System.Drawing.Point(539, 67)
        Me.CmdChonExcel.Name = "CmdChonExcel"
        Me.CmdChonExcel.Size = New System.Drawing.Size(132, 25)
        Me.CmdChonExcel.TabIndex = 2
        Me.CmdChonExcel.Text = "&Chọn tệp excel"
        Me.CmdChonExcel.UseVisualStyleBackColor = True
        '
        'ChkDoiTenFile
        '
        Me.ChkDoiTenFile.AutoSize = True
        Me.ChkDoiTenFile.Checked = True
        Me.ChkDoiTenFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkDoiTenFile.Location = New System.Drawing.Point(148, 44)
        Me.ChkDoiTenFile.Name = "ChkDoiTenFile"
        Me.ChkDoiTenFile.Size = New System.Drawing.Size(275, 18)
        Me.ChkDoiTenFile.TabIndex = 0
        Me.ChkDoiTenFile.Text = "Đổi tên File (thêm từ Clean vào cuối tên tệp)"
        Me.ChkDoiTenFile.UseVisualStyleBackColor = True
        '
        'cmdhuybo
        '
        Me.cmdhuybo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdhuybo.Image = CType(resources.GetObject("cmdhuybo.Image"), System.Drawing.Image)
        Me.cmdhuybo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdhuybo.Location = New System.Drawing.Point(357, 164)
        Me.cmdhuybo.Name = "cmdhuybo"
        Me.cmdhuybo.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.cmdhuybo.Size = New System.Drawing.Size(82, 26)
        Me.cmdhuybo.TabIndex = 4
        Me.cmdhuybo.Text = "Đó&ng"
        Me.cmdhuybo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdhuybo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdhuybo.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(493, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(178, 14)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Hỗ trợ kỹ thuật: 0900 000 000"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 197)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(123, 14)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Copyright Delta 2018"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Excel Files  (*.xls, *.xlsx)|*.xls*|Delta Files (*.dtc6, *.dtc7, *.dtc8)|*.dtc*|Al" & _
    "l Files (*.*)|*.*"
        '
        'OptDuToan
        '
        Me.OptDuToan.AutoSize = True
        Me.OptDuToan.Location = New System.Drawing.Point(357, 97)
        Me.OptDuToan.Name = "OptDuToan"
        Me.OptDuToan.Size = New System.Drawing.Size(176, 18)
        Me.OptDuToan.TabIndex = 16
        Me.OptDuToan.Text = "Chuyển tệp dự toán (dtc8)"
        Me.OptDuToan.UseVisualStyleBackColor = True
        '
        'OptExcel
        '
        Me.OptExcel.AutoSize = True
        Me.OptExcel.Checked = True
        Me.OptExcel.Location = New System.Drawing.Point(149, 97)
        Me.OptExcel.Name = "OptExcel"
        Me.OptExcel.Size = New System.Drawing.Size(166, 18)
        Me.OptExcel.TabIndex = 17
        Me.OptExcel.TabStop = True
        Me.OptExcel.Text = "Chuyển tệp đã xuất excel"
        Me.OptExcel.UseVisualStyleBackColor = True
        '
        'FrmRemoveMacro
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(687, 220)
        Me.Controls.Add(Me.OptExcel)
        Me.Controls.Add(Me.OptDuToan)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdhuybo)
        Me.Controls.Add(Me.ChkDoiTenFile)
        Me.Controls.Add(Me.CmdChonExcel)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.Cmdremovemacro)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtFilename)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmRemoveMacro"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Delta8.x Macro Remover (dùng để làm sạch file trước khi gửi Email)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Cmdremovemacro As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtFilename As System.Windows.Forms.TextBox
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents CmdChonExcel As System.Windows.Forms.Button
    Friend WithEvents ChkDoiTenFile As System.Windows.Forms.CheckBox
    Friend WithEvents cmdhuybo As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents OptDuToan As RadioButton
    Friend WithEvents OptExcel As RadioButton
End Class
