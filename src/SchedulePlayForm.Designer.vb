<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SchedulePlayForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.nudHour = New System.Windows.Forms.NumericUpDown()
        Me.lblColon = New System.Windows.Forms.Label()
        Me.nudMinute = New System.Windows.Forms.NumericUpDown()
        Me.lblColon2 = New System.Windows.Forms.Label()
        Me.nudSecond = New System.Windows.Forms.NumericUpDown()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnUnschedule = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.nudHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSecond, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(15, 15)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(170, 17)
        Me.lblTitle.Text = "请设置定时播放的时间："
        '
        'nudHour
        '
        Me.nudHour.Location = New System.Drawing.Point(18, 45)
        Me.nudHour.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.nudHour.Name = "nudHour"
        Me.nudHour.Size = New System.Drawing.Size(54, 23)
        Me.nudHour.TabIndex = 1
        Me.nudHour.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblColon
        '
        Me.lblColon.AutoSize = True
        Me.lblColon.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblColon.Location = New System.Drawing.Point(74, 43)
        Me.lblColon.Name = "lblColon"
        Me.lblColon.Size = New System.Drawing.Size(21, 27)
        Me.lblColon.Text = ":"
        '
        'nudMinute
        '
        Me.nudMinute.Location = New System.Drawing.Point(97, 45)
        Me.nudMinute.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudMinute.Name = "nudMinute"
        Me.nudMinute.Size = New System.Drawing.Size(54, 23)
        Me.nudMinute.TabIndex = 2
        Me.nudMinute.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblColon2
        '
        Me.lblColon2.AutoSize = True
        Me.lblColon2.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblColon2.Location = New System.Drawing.Point(153, 43)
        Me.lblColon2.Name = "lblColon2"
        Me.lblColon2.Size = New System.Drawing.Size(21, 27)
        Me.lblColon2.Text = ":"
        '
        'nudSecond
        '
        Me.nudSecond.Location = New System.Drawing.Point(176, 45)
        Me.nudSecond.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.nudSecond.Name = "nudSecond"
        Me.nudSecond.Size = New System.Drawing.Size(54, 23)
        Me.nudSecond.TabIndex = 3
        Me.nudSecond.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(15, 90)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(70, 30)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "确定"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'btnUnschedule
        '
        Me.btnUnschedule.Location = New System.Drawing.Point(91, 90)
        Me.btnUnschedule.Name = "btnUnschedule"
        Me.btnUnschedule.Size = New System.Drawing.Size(80, 30)
        Me.btnUnschedule.TabIndex = 5
        Me.btnUnschedule.Text = "取消定时"
        Me.btnUnschedule.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(177, 90)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(70, 30)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "关闭"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'SchedulePlayForm
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(265, 135)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.nudHour)
        Me.Controls.Add(Me.lblColon)
        Me.Controls.Add(Me.nudMinute)
        Me.Controls.Add(Me.lblColon2)
        Me.Controls.Add(Me.nudSecond)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnUnschedule)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SchedulePlayForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "定时播放"
        CType(Me.nudHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSecond, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents nudHour As NumericUpDown
    Friend WithEvents lblColon As Label
    Friend WithEvents nudMinute As NumericUpDown
    Friend WithEvents lblColon2 As Label
    Friend WithEvents nudSecond As NumericUpDown
    Friend WithEvents btnOK As Button
    Friend WithEvents btnUnschedule As Button
    Friend WithEvents btnCancel As Button
End Class
