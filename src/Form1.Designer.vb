<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LServFile = New System.Windows.Forms.Label
        Me.Progressbar1 = New System.Windows.Forms.ProgressBar
        Me.Button1 = New System.Windows.Forms.Button
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.WB = New System.Windows.Forms.WebBrowser
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'LServFile
        '
        Me.LServFile.AutoSize = True
        Me.LServFile.Location = New System.Drawing.Point(7, 4)
        Me.LServFile.Name = "LServFile"
        Me.LServFile.Size = New System.Drawing.Size(83, 12)
        Me.LServFile.TabIndex = 0
        Me.LServFile.Text = "网络文件Url："
        '
        'Progressbar1
        '
        Me.Progressbar1.Location = New System.Drawing.Point(15, 27)
        Me.Progressbar1.Name = "Progressbar1"
        Me.Progressbar1.Size = New System.Drawing.Size(577, 23)
        Me.Progressbar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.Progressbar1.TabIndex = 1
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(598, 52)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(44, 50)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "下载"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(17, 54)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(575, 21)
        Me.TextBox1.TabIndex = 3
        Me.TextBox1.Text = "https://dl-ali.momoapk.com/android/market/sem/momo_8.28_c1005.apk"
        '
        'WB
        '
        Me.WB.Location = New System.Drawing.Point(758, 12)
        Me.WB.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WB.Name = "WB"
        Me.WB.Size = New System.Drawing.Size(34, 38)
        Me.WB.TabIndex = 4
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(15, 81)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(575, 21)
        Me.TextBox2.TabIndex = 3
        Me.TextBox2.Text = "C:\Temp\momo_8.28_c1005.apk"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(647, 105)
        Me.ControlBox = False
        Me.Controls.Add(Me.WB)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Progressbar1)
        Me.Controls.Add(Me.LServFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximumSize = New System.Drawing.Size(653, 137)
        Me.MinimumSize = New System.Drawing.Size(653, 137)
        Me.Name = "Form1"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "示例文件上传/下载器"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LServFile As System.Windows.Forms.Label
    Friend WithEvents Progressbar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents WB As System.Windows.Forms.WebBrowser
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
End Class
