<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form4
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form4))
        TextBox1 = New TextBox()
        Button1 = New Button()
        ListView1 = New ListView()
        lblUserVip = New Label()
        Button2 = New Button()
        SuspendLayout()
        ' 
        ' TextBox1
        ' 
        TextBox1.Location = New Point(87, 22)
        TextBox1.Name = "TextBox1"
        TextBox1.Size = New Size(388, 23)
        TextBox1.TabIndex = 1
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(481, 22)
        Button1.Name = "Button1"
        Button1.Size = New Size(63, 23)
        Button1.TabIndex = 2
        Button1.Text = "浏览"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' ListView1
        ' 
        ListView1.Location = New Point(87, 51)
        ListView1.Name = "ListView1"
        ListView1.Size = New Size(457, 334)
        ListView1.TabIndex = 3
        ListView1.UseCompatibleStateImageBehavior = False
        ' 
        ' lblUserVip
        ' 
        lblUserVip.AutoSize = True
        lblUserVip.Location = New Point(87, 395)
        lblUserVip.Name = "lblUserVip"
        lblUserVip.Size = New Size(46, 17)
        lblUserVip.TabIndex = 6
        lblUserVip.Text = "Label4"
        ' 
        ' Button2
        ' 
        Button2.Location = New Point(487, 391)
        Button2.Name = "Button2"
        Button2.Size = New Size(57, 23)
        Button2.TabIndex = 7
        Button2.Text = "升级"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' Form4
        ' 
        AutoScaleDimensions = New SizeF(7F, 17F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(589, 421)
        Controls.Add(Button2)
        Controls.Add(lblUserVip)
        Controls.Add(ListView1)
        Controls.Add(Button1)
        Controls.Add(TextBox1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        Name = "Form4"
        StartPosition = FormStartPosition.CenterScreen
        Text = "系统设置"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents ListView1 As ListView
    Friend WithEvents lblUserVip As Label
    Friend WithEvents Button2 As Button
End Class
