Imports System.Diagnostics
Imports System.Net
Imports System.Reflection

' Starts the pay API stand-in (stubs/PayApi) on the port that App.config's PayApiUrl names.
Public NotInheritable Class PayApiStub
    Implements IDisposable
    ''' <summary>
    ''' The stub process keeps every order in memory, so orders made by one test are still there in
    ''' the next.
    ''' </summary>
    Private ReadOnly server As Process

    Public Sub New()
        ' Runs PayApi.exe from the test output folder under mono, without the shell, on the same
        ' port that MarkOrder addresses.
        server = Process.Start(New ProcessStartInfo("mono", $"""{IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PayApi.exe")}"" 18080") With {.UseShellExecute = False})
        ' Polls for up to 20 seconds: a refused connection sleeps 100 ms and retries. Once the
        ' deadline passes the When filter no longer matches, so the SocketException escapes and
        ' the fixture fails.
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", 18080)
                    Exit Do
                End Using
            Catch ex As Sockets.SocketException When Date.Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

''' <summary>
''' xUnit builds one PayApiStub before the first test here and disposes it after the last, which
''' kills the process.
''' </summary>
Public Class PayTests
    Implements IClassFixture(Of PayApiStub)

    ' Opens the payment window from the settings centre and waits until it shows the order unpaid.
    Private Shared Async Function StartUpgrade(user As String) As Task(Of frmPayQr)
        Dim settings As Form4 = Await SettingsTests.OpenSettings(user)
        Ui.Click(settings.Button2)
        Dim pay As frmPayQr = Await Ui.WaitForm(Of frmPayQr)()
        ' MarkOrder finds the order by the window's TradeOrderNo, so the script first waits until
        ' the label shows the WP status the stub gives each new order.
        Await Ui.Until(Function() pay.Label1.Text = "等待支付中（WP）", "the order to be waiting")
        Return pay
    End Function

    Private Shared Sub MarkOrder(pay As frmPayQr, status As String)
        Using client As New WebClient()
            ' The status is sent unescaped, as OD or CD. For an unknown order the stub answers
            ' 404, which makes DownloadString throw and fails the test.
            client.DownloadString($"http://127.0.0.1:18080/test/set_status?trade_order_id={Uri.EscapeDataString(pay.TradeOrderNo)}&status={status}")
        End Using
    End Sub

    <Fact>
    Public Sub PaidOrderMakesUserVipForOneYear()
        Db.AddUser("t_pay", "Pay#2028")
        ' The old price is kept for Finally; 88.5 must be shown with two decimals, as 88.50.
        Dim price As Object = Db.Scalar("SELECT viponeprice FROM setxitong WHERE id=1")
        Db.Scalar("UPDATE setxitong SET viponeprice=88.5 WHERE id=1")
        Try
            Ui.Run(Async Function()
                       Dim pay As frmPayQr = Await StartUpgrade("t_pay")
                       Assert.Equal("年度会员价格：88.50 元", pay.Label2.Text)
                       Await Ui.Until(Function() pay.PictureBox1.Image IsNot Nothing, "the QR image")
                       MarkOrder(pay, "OD")
                       Assert.Equal("会员升级成功，有效期已延长一年！", Await Ui.Message())
                       ' COUNT(*) comes back as Long; the end date must be exactly one year after
                       ' today, the same date the settings label shows.
                       Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM yonghu WHERE name='t_pay' AND vip=1 AND startdate=CURDATE() AND enddate=DATE_ADD(CURDATE(), INTERVAL 1 YEAR)"))
                       Assert.Equal($"当前账号：t_pay | 正式用户，有效期至{Date.Today.AddYears(1):yyyy年MM月dd日}", Ui.Open(Of Form4)().lblUserVip.Text)
                   End Function)
        Finally
            Db.Scalar("UPDATE setxitong SET viponeprice=@p0 WHERE id=1", price)
            Db.Scalar("DELETE FROM yonghu WHERE name='t_pay'")
        End Try
    End Sub

    <Fact>
    Public Sub CancelledOrderClosesPaymentAndLeavesUserFree()
        Db.AddUser("t_pay", "Pay#2028")
        Try
            Ui.Run(Async Function()
                       Dim pay As frmPayQr = Await StartUpgrade("t_pay")
                       MarkOrder(pay, "CD")
                       Assert.Equal("订单已取消", Await Ui.Message())
                       ' The payment window closes on its own after the cancellation message; the
                       ' script waits for that.
                       Await Ui.Until(Function() Ui.Open(Of frmPayQr)() Is Nothing, "the payment window to close")
                       Assert.Equal(0, Db.Scalar("SELECT vip FROM yonghu WHERE name='t_pay'"))
                       Assert.Equal("当前账号：t_pay | 免费用户，永久", Ui.Open(Of Form4)().lblUserVip.Text)
                   End Function)
        Finally
            Db.Scalar("DELETE FROM yonghu WHERE name='t_pay'")
        End Try
    End Sub

    <Fact>
    Public Sub UpgradeIsRefusedWithoutUserAndWhenTheOrderIsNotCreated()
        Ui.Run(Async Function()
                   Dim anonymous As New Form4()
                   anonymous.Show()
                   Ui.Click(anonymous.Button2)
                   Assert.Equal("请先登录账号！", Await Ui.Message())
                   anonymous.Close()

                   ' t_pay is not added to yonghu in this test, yet the order request is still
                   ' expected to be sent.
                   Dim settings As Form4 = Await SettingsTests.OpenSettings("t_pay")
                   Dim payApiUrl As FieldInfo = GetType(Form4).GetField("PayApiUrl", BindingFlags.NonPublic Or BindingFlags.Instance)
                   ' The private field is set by reflection; the form is expected to put 创建订单失败：
                   ' before the service's msg.
                   payApiUrl.SetValue(settings, "http://127.0.0.1:18080/query_order.php") ' answers code 1 for an order it does not know
                   Ui.Click(settings.Button2)
                   Assert.Equal("创建订单失败：订单不存在", Await Ui.Message())
                   ' An unknown path gets HTTP 404, which the form reports by the HttpStatusCode
                   ' name NotFound.
                   payApiUrl.SetValue(settings, "http://127.0.0.1:18080/no_such_address")
                   Ui.Click(settings.Button2)
                   Assert.StartsWith("服务器返回异常码：NotFound", Await Ui.Message())
                   Assert.Null(Ui.Open(Of frmPayQr)())
               End Function)
    End Sub
End Class
