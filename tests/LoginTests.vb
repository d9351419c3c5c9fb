''' <summary>
''' Signs in through the login window as a user would; each test adds its user row to yonghu first
''' and deletes it in Finally whatever the outcome. One test submits with Enter in the password box
''' and expects the main window to show the account name while the login window is hidden. The other
''' goes through the refusals in order: empty name, empty password, wrong password, unreachable
''' database.
''' </summary>
Public Class LoginTests
    Private Shared Function Field(login As Form2, name As String) As TextBox
        Return Ui.Member(Of TextBox)(login, name)
    End Function

    <Fact>
    Public Sub RightPasswordWithEnterOpensMainWindowAndHidesLogin()
        Db.AddUser("t_login", "Login#2028")
        Try
            Ui.Run(Async Function()
                       Dim login As New Form2()
                       login.Show()
                       Ui.Type(Field(login, "txtUser"), "t_login")
                       Ui.Type(Field(login, "txtPwd"), "Login#2028")
                       Ui.Raise(Field(login, "txtPwd"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
                       Dim main As Form1 = Await Ui.WaitForm(Of Form1)()
                       Assert.False(login.Visible)
                       Assert.Contains("t_login", Ui.Member(Of Label)(main, "Label1").Text)
                   End Function)
        Finally
            Db.Scalar("DELETE FROM yonghu WHERE name=@p0", "t_login")
        End Try
    End Sub

    <Fact>
    Public Sub EmptyFieldsAndWrongPasswordAreRefused()
        Db.AddUser("t_login", "Login#2028")
        Try
            Ui.Run(Async Function()
                       Dim login As New Form2()
                       login.Show()
                       Dim loginButton As Button = Ui.Member(Of Button)(login, "btnLogin")
                       Ui.Click(loginButton)
                       Assert.Equal("请输入用户名", Await Ui.Message())

                       Ui.Type(Field(login, "txtUser"), "t_login")
                       Ui.Click(loginButton)
                       Assert.Equal("请输入密码", Await Ui.Message())

                       ' This differs from the stored password only in the case of its first
                       ' letter, so the check is expected to tell case apart.
                       Ui.Type(Field(login, "txtPwd"), "login#2028")
                       Ui.Click(loginButton)
                       Assert.Equal("用户名或密码错误！", Await Ui.Message())
                       ' After a wrong password the box shows its placeholder text again, tagged
                       ' placeholder.
                       Assert.Equal("请输入密码", Field(login, "txtPwd").Text)
                       Assert.Equal("placeholder", Field(login, "txtPwd").Tag)

                       ' Even the right password must then end in a database error message, with
                       ' no main window shown.
                       Ui.Unreachable(login)
                       Ui.Type(Field(login, "txtPwd"), "Login#2028")
                       Ui.Click(loginButton)
                       Assert.StartsWith("数据库操作异常：", Await Ui.Message())
                       Assert.Null(Ui.Open(Of Form1)())
                   End Function)
        Finally
            Db.Scalar("DELETE FROM yonghu WHERE name=@p0", "t_login")
        End Try
    End Sub
End Class
