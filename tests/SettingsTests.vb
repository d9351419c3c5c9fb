Imports System.IO

Public Class SettingsTests
    ' Opens the settings centre as the main window of a signed-in user does.
    Friend Shared Async Function OpenSettings(user As String) As Task(Of Form4)
        Dim main As New Form1(user)
        main.Show()
        ' The click is only queued, since ShowDialog inside it would otherwise block the script.
        Ui.Click(Ui.Member(Of Button)(main, "Button1"))
        Return Await Ui.WaitForm(Of Form4)()
    End Function

    Friend Shared Async Function CloseSettings(settings As Form4) As Task
        settings.Close()
        ' Form1 shows the settings form in a Using block, so IsDisposed marks that ShowDialog has
        ' returned to the main window.
        Await Ui.Until(Function() settings.IsDisposed, "the main window to be back from the settings centre")
    End Function

    <Fact>
    Public Sub VipStatusForFreeVipUnknownAndNoUser()
        Db.AddUser("t_free", "Free#2028")
        ' A VIP with end date 2027-03-01 is expected to show it as 2027年03月01日.
        Db.AddUser("t_vip", "Vip#2028", 1, New Date(2027, 3, 1))
        Try
            Ui.Run(Async Function()
                       Dim expected As New Dictionary(Of String, String) From {
                           {"t_free", "当前账号：t_free | 免费用户，永久"},
                           {"t_vip", "当前账号：t_vip | 正式用户，有效期至2027年03月01日"},
                           {"t_nobody", "当前账号：t_nobody | 用户信息不存在"}}
                       For Each pair In expected
                           Dim settings As Form4 = Await OpenSettings(pair.Key)
                           Assert.Equal(pair.Value, settings.lblUserVip.Text)
                           ' Each window is closed first, since Open returns the first visible
                           ' Form4 and could otherwise hand back the previous one.
                           Await CloseSettings(settings)
                       Next
                       Dim anonymous As New Form4()
                       anonymous.Show()
                       ' A Form4 that never got a LoginUserName shows 未登录用户.
                       Assert.Equal("未登录用户", anonymous.lblUserVip.Text)
                   End Function)
        Finally
            Db.Scalar("DELETE FROM yonghu WHERE name IN ('t_free', 't_vip')")
        End Try
    End Sub

    Private Shared Sub AddDownloads(user As String, count As Integer)
        Db.Scalar("DELETE FROM downlist WHERE name=@p0", user)
        ' Row i is titled 资料i and dated 2026-01-01 plus i days, so a higher i is newer; count 3
        ' gives 资料1 on 01-02 up to 资料3 on 01-04.
        For i As Integer = 1 To count
            Db.Scalar("INSERT INTO downlist(name, title, downdate) VALUES(@p0, @p1, @p2)", user, "资料" & i, New Date(2026, 1, 1).AddDays(i))
        Next
    End Sub

    <Fact>
    Public Sub RecentDownloadsNewestFirstNumberedWithDates()
        AddDownloads("t_down", 3)
        Try
            Ui.Run(Async Function()
                       Dim list As ListView = (Await OpenSettings("t_down")).ListView1
                       Dim rows = list.Items.Cast(Of ListViewItem)().Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(cell) cell.Text)))
                       ' Rows are expected newest first, numbered from 1, with the date as
                       ' yyyy年MM月dd日.
                       Assert.Equal({"1|资料3|2026年01月04日", "2|资料2|2026年01月03日", "3|资料1|2026年01月02日"}, rows)
                   End Function)
        Finally
            Db.Scalar("DELETE FROM downlist WHERE name='t_down'")
        End Try
    End Sub

    <Fact>
    Public Sub NoDownloadsSaysSoAndMoreThanTwentyShowsTheNewestTwenty()
        AddDownloads("t_down", 25)
        Try
            Ui.Run(Async Function()
                       Dim settings As Form4 = Await OpenSettings("t_down")
                       ' Of 25 rows only the newest 20 show: 资料25 as number 1 down to 资料6 as
                       ' number 20.
                       Assert.Equal(20, settings.ListView1.Items.Count)
                       Assert.Equal("资料25", settings.ListView1.Items(0).SubItems(1).Text)
                       Assert.Equal("20", settings.ListView1.Items(19).Text)
                       Assert.Equal("资料6", settings.ListView1.Items(19).SubItems(1).Text)
                       Await CloseSettings(settings)

                       settings = Await OpenSettings("t_none")
                       ' A user with no rows gets a single placeholder item.
                       Assert.Equal({"暂无下载记录"}, settings.ListView1.Items.Cast(Of ListViewItem)().Select(Function(item) item.Text))
                   End Function)
        Finally
            Db.Scalar("DELETE FROM downlist WHERE name='t_down'")
        End Try
    End Sub

    <Fact>
    Public Sub ChosenFolderIsSavedToSetIniAndShownAgainWhileItExists()
        ' The folder name has non-ASCII characters, so saving and reading set.ini must keep them
        ' intact.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "t_下载目录")
        Dim iniPath As String = Path.Combine(Application.StartupPath, "set.ini")
        Directory.CreateDirectory(folder)
        ' Deleting set.ini first makes the empty TextBox1 below mean that no folder is saved.
        File.Delete(iniPath)
        Try
            Ui.Run(Async Function()
                       Dim settings As Form4 = Await OpenSettings("t_folder")
                       Assert.Equal("", settings.TextBox1.Text)
                       Ui.Type(settings.TextBox1, folder)
                       Ui.Click(settings.Button1)
                       Dim dialog As Form = Nothing
                       Await Ui.Until(Function()
                                          ' The folder dialog appears as an open form and is found
                                          ' by its type name; the test expects its OK button to
                                          ' pick the typed folder.
                                          dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "DialogForm")
                                          Return dialog IsNot Nothing
                                      End Function, "the folder dialog")
                       Ui.Click(dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK"))
                       Assert.Equal("下载保存路径已保存！", Await Ui.Message())
                       Assert.Equal(folder, settings.TextBox1.Text)
                       ' The choice is saved as a SelectFolder= line in set.ini beside the
                       ' program.
                       Assert.Contains("SelectFolder=" & folder, File.ReadAllText(iniPath))
                       Await CloseSettings(settings)

                       settings = Await OpenSettings("t_folder")
                       Assert.Equal(folder, settings.TextBox1.Text)
                       Await CloseSettings(settings)

                       Directory.Delete(folder)
                       ' Once the folder is gone, the saved path is no longer shown, though
                       ' set.ini still holds it.
                       Assert.Equal("", (Await OpenSettings("t_folder")).TextBox1.Text)
                   End Function)
        Finally
            File.Delete(iniPath)
            ' Directory.Delete throws on a missing folder, and on success the script has already
            ' deleted it.
            If Directory.Exists(folder) Then Directory.Delete(folder)
        End Try
    End Sub
End Class
