''' <summary>
''' Runs the program from its real entry point and follows one user from login to the main window,
''' into the settings centre and back. It expects the name to travel along and no form to stay open.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub ProgramStartShowsLoginThenMainWindowOpensSettingsForThatUser()
        Db.AddUser("t_start", "Start#2028")
        Try
            Ui.Run(Async Function()
                       ' The entry point shows the login window itself, so the script waits for it
                       ' instead of creating one.
                       Dim login As Form2 = Await Ui.WaitForm(Of Form2)()
                       Ui.Type(Ui.Member(Of TextBox)(login, "txtUser"), "t_start")
                       Ui.Type(Ui.Member(Of TextBox)(login, "txtPwd"), "Start#2028")
                       Ui.Click(Ui.Member(Of Button)(login, "btnLogin"))
                       Dim main As Form1 = Await Ui.WaitForm(Of Form1)()
                       Assert.False(login.Visible)
                       Assert.Contains("t_start", Ui.Member(Of Label)(main, "Label1").Text)

                       Ui.Click(Ui.Member(Of Button)(main, "Button1"))
                       Dim settings As Form4 = Await Ui.WaitForm(Of Form4)()
                       Assert.Equal("t_start", settings.LoginUserName)
                       settings.Close()
                       Await Ui.Until(Function() settings.IsDisposed, "the main window to be back from the settings centre")
                       ' Form1's FormClosed calls Application.Exit, which closes the hidden login
                       ' window too.
                       main.Close()
                       Assert.Empty(Application.OpenForms)
                   End Function, startProgram:=True)
        Finally
            Db.Scalar("DELETE FROM yonghu WHERE name=@p0", "t_start")
        End Try
    End Sub
End Class
