Imports System.Reflection

Public Class RegisterTests
    ''' <summary>
    ''' Each value goes through Ui.Type, which enters and leaves the box, so placeholder handling
    ''' runs as it does for a user typing.
    ''' </summary>
    Private Shared Sub Fill(form As Form3, user As String, pwd As String, confirm As String, email As String)
        Ui.Type(Ui.Member(Of TextBox)(form, "txtUser"), user)
        Ui.Type(Ui.Member(Of TextBox)(form, "txtPwd"), pwd)
        Ui.Type(Ui.Member(Of TextBox)(form, "txtPwdConfirm"), confirm)
        Ui.Type(Ui.Member(Of TextBox)(form, "txtEmail"), email)
    End Sub

    ''' <summary>
    ''' Ui.Click only queues the click, so Message can wait for the box the click raises and return
    ''' its text after closing it.
    ''' </summary>
    Private Shared Async Function Submit(form As Form3) As Task(Of String)
        Ui.Click(Ui.Member(Of Button)(form, "btnRegister"))
        Return Await Ui.Message()
    End Function

    Private Shared Sub Clean()
        ' The backslash escapes the underscore, which LIKE would otherwise match to any character,
        ' so only names beginning with t_reg are deleted, such as t_reg_ip and t_reg_new.
        Db.Scalar("DELETE FROM yonghu WHERE name LIKE 't\_reg%'")
    End Sub

    <Fact>
    Public Sub RegisterFromLoginWindowThenLogIn()
        Clean()
        Try
            Ui.Run(Async Function()
                       Dim login As New Form2()
                       login.Show()
                       Ui.Raise(Ui.Member(Of TextBox)(login, "txtUser"), "OnLeave", EventArgs.Empty) ' the click takes the focus
                       Ui.Click(Ui.Member(Of Button)(login, "btnRegister"))
                       Dim form As Form3 = Await Ui.WaitForm(Of Form3)()
                       Fill(form, "t_reg", "Safe#2028", "Safe#2028", "t_reg@test.cn")
                       ' Two message boxes follow in turn: first the register form's own, then the
                       ' login window's welcome once the form has closed with OK.
                       Assert.Equal("注册成功！即将跳转登录页面", Await Submit(form))
                       Assert.Equal("注册成功！欢迎 t_reg，请登录。", Await Ui.Message())
                       Assert.Equal(DialogResult.OK, form.DialogResult)
                       Assert.Equal("t_reg", Ui.Member(Of TextBox)(login, "txtUser").Text)
                       ' The login password box is expected back on its placeholder, while the
                       ' name box keeps the new account.
                       Assert.Equal("", Ui.RealText(Ui.Member(Of TextBox)(login, "txtPwd")))
                       ' The row must hold the MD5 of the password, the email and a non-empty
                       ' ipdizhi.
                       Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM yonghu WHERE name=@p0 AND password=MD5(@p1) AND email=@p2 AND ipdizhi<>''",
                                                  "t_reg", "Safe#2028", "t_reg@test.cn"))

                       Ui.Type(Ui.Member(Of TextBox)(login, "txtPwd"), "Safe#2028")
                       Ui.Click(Ui.Member(Of Button)(login, "btnLogin"))
                       Assert.Contains("t_reg", Ui.Member(Of Label)(Await Ui.WaitForm(Of Form1)(), "Label1").Text)
                   End Function)
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub EmptyFieldsAndBadEmailAreRefusedInOrderAndResetRestoresPlaceholders()
        Ui.Run(Async Function()
                   Dim form As New Form3()
                   form.Show()
                   ' Each submit fills only the field the last message named, so every message
                   ' proves that all checks before it passed: name, password, confirmation, email,
                   ' then email format.
                   Assert.Equal("用户名不能为空！", Await Submit(form))
                   Ui.Type(Ui.Member(Of TextBox)(form, "txtUser"), "t_reg")
                   Assert.Equal("密码不能为空！", Await Submit(form))
                   Ui.Type(Ui.Member(Of TextBox)(form, "txtPwd"), "Safe#2028")
                   Assert.Equal("请输入确认密码！", Await Submit(form))
                   Ui.Type(Ui.Member(Of TextBox)(form, "txtPwdConfirm"), "Safe#2028")
                   Assert.Equal("邮箱不能为空！", Await Submit(form))
                   Ui.Type(Ui.Member(Of TextBox)(form, "txtEmail"), "t_reg@test")
                   Assert.Equal("邮箱格式不正确，请输入合法邮箱！", Await Submit(form))
                   ' A badly formed email is cleared back to its placeholder.
                   Assert.Equal("电子邮箱", Ui.Member(Of TextBox)(form, "txtEmail").Text)

                   Fill(form, "t_reg", "Safe#2028", "Safe#2028", "t_reg@test.cn")
                   Ui.Click(Ui.Member(Of Button)(form, "btnReset"))
                   ' The reset click is only queued; the delay lets the message loop run it before
                   ' the boxes are read.
                   Await Task.Delay(100)
                   Assert.Equal("", Ui.RealText(Ui.Member(Of TextBox)(form, "txtUser")))
                   Dim expected As New Dictionary(Of String, String) From {
                       {"txtPwd", "密码（至少6位）"}, {"txtPwdConfirm", "确认密码"}, {"txtEmail", "电子邮箱"}}
                   For Each pair In expected
                       Dim box As TextBox = Ui.Member(Of TextBox)(form, pair.Key)
                       Assert.Equal(pair.Value, box.Text)
                       Assert.Equal("placeholder", box.Tag)
                       ' Placeholders are shown as plain text, so the password boxes must drop
                       ' their password character.
                       Assert.False(box.UseSystemPasswordChar)
                   Next
               End Function)
    End Sub

    <Fact>
    Public Sub TakenIpEmailAndNameAreRefused()
        Clean()
        Try
            Ui.Run(Async Function()
                       Dim form As New Form3()
                       form.Show()
                       ' Calls the form's private GetClientIP so that the inserted row carries the
                       ' very address the form will check.
                       Dim ip As String = CStr(GetType(Form3).GetMethod("GetClientIP", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing))
                       Db.Scalar("INSERT INTO yonghu(name, password, email, ipdizhi) VALUES('t_reg_ip', '', 't_reg_ip@test.cn', @p0)", ip)
                       Fill(form, "t_reg_new", "Safe#2028", "Safe#2028", "t_reg_new@test.cn")
                       ' The IP check comes first: the name and email here are still free.
                       Assert.Equal("你已注册过账号，请勿恶意注册！", Await Submit(form))

                       Db.Scalar("UPDATE yonghu SET ipdizhi='192.0.2.9' WHERE name='t_reg_ip'")
                       Fill(form, "t_reg_new", "Safe#2028", "Safe#2028", "t_reg_ip@test.cn")
                       Assert.Equal("该邮箱已被其他账号使用，请更换邮箱！", Await Submit(form))

                       Fill(form, "t_reg_ip", "Safe#2028", "Safe#2028", "t_reg_new@test.cn")
                       Assert.Equal("该用户名已被注册，请更换用户名！", Await Submit(form))
                       ' A taken name is cleared from the box.
                       Assert.Equal("", Ui.RealText(Ui.Member(Of TextBox)(form, "txtUser")))

                       Ui.Unreachable(form)
                       Fill(form, "t_reg_new", "Safe#2028", "Safe#2028", "t_reg_new@test.cn")
                       ' Db.Scalar keeps the App.config connection, so the count below still
                       ' reaches the database while the form cannot; only t_reg_ip may exist.
                       Assert.StartsWith("数据库操作异常：", Await Submit(form))
                       Assert.True(form.Visible)
                       Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM yonghu WHERE name LIKE 't\_reg%'"))
                   End Function)
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub DifferingWeakAndShortPasswordsAreRefused()
        Clean()
        Try
            Ui.Run(Async Function()
                       Dim form As New Form3()
                       form.Show()
                       For Each pwds In {({"Safe#2028", "Safe#2029"}), ({"123456", "123456"}), ({"ab#1", "ab#1"})}
                           Fill(form, "t_reg", pwds(0), pwds(1), "t_reg@test.cn")
                           ' The first pair differs; 123456 is weak and ab#1 has only four
                           ' characters, and both of those get the same message. Each refusal
                           ' resets the confirmation box to its placeholder.
                           Assert.Equal(If(pwds(0) = "Safe#2028", "两次输入的密码不一致，请重新输入！", "密码禁止使用简单弱密码，长度至少6位！"), Await Submit(form))
                           Assert.Equal("确认密码", Ui.Member(Of TextBox)(form, "txtPwdConfirm").Text)
                       Next
                       ' No refused attempt may write a row.
                       Assert.Equal(0L, Db.Scalar("SELECT COUNT(*) FROM yonghu WHERE name LIKE 't\_reg%'"))
                   End Function)
        Finally
            Clean()
        End Try
    End Sub
End Class
