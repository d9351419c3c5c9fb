''' <summary>
''' Shows the signed-in account and opens the settings centre modally for it; closing this window
''' exits the application.
''' </summary>
Public Class Form1
    Private ReadOnly userName As String

    Public Sub New(userName As String)
        InitializeComponent()
        Me.userName = userName
        Label1.Text = $"当前账号：{userName}"
    End Sub

    ' ==== 打开设置中心（传入登录用户名） ====
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Using disposes the dialog once ShowDialog returns; the tests wait on IsDisposed.
        Using settingsForm As New Form4()
            settingsForm.LoginUserName = userName
            settingsForm.ShowDialog(Me)
        End Using
    End Sub

    ' ==== 登录窗口只是隐藏，关闭主窗口即退出程序 ====
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Application.Exit()
    End Sub
End Class
