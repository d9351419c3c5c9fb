Imports Microsoft.VisualBasic.ApplicationServices
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http

Partial Public Class frmPayQr
   Inherits Form

   ''' <summary>
   ''' TradeOrderNo and ApiQueryUrl must both be non-blank for a tick to poll; while either is blank
   ''' each tick returns before stopping the timer, so polling begins on the first tick after both
   ''' are set.
   ''' </summary>
   Public Property TradeOrderNo As String = ""
   Public Property QrCodeUrl As String = ""
   Public Property ApiQueryUrl As String = ""
   ''' <summary>
   ''' Optional; it is added to the status query only when non-blank.
   ''' </summary>
   Public Property OpenOrderId As String = ""
   ''' <summary>
   ''' A single client serves both the QR image download and every status poll.
   ''' </summary>
   Private ReadOnly http As New HttpClient()
   ''' <summary>
   ''' Stays 99 when the database read fails or yields no value.
   ''' </summary>
   Private vipPrice As Decimal = 99D
   ''' <summary>
   ''' Counts network failures; it is reset on load and whenever a poll returns a non-blank status,
   ''' and other outcomes leave it unchanged.
   ''' </summary>
   Private failCount As Integer = 0
   Private Const MaxFailAllow As Integer = 10

   Private Async Sub frmPayQr_Load(sender As Object, e As EventArgs) Handles MyBase.Load
       Me.Text = "会员充值 - 扫码支付"
       Dim connstr As String = ConfigurationManager.ConnectionStrings("anquanDb").ConnectionString
       Try
           Using conn As New MySqlConnection(connstr)
               conn.Open()
               Dim sql As String = "SELECT viponeprice FROM setxitong WHERE id=1"
               Using cmd As New MySqlCommand(sql, conn)
                   Dim obj = cmd.ExecuteScalar()
                   ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is
                   ' null; both keep the default price.
                   If obj IsNot Nothing AndAlso Not DBNull.Value.Equals(obj) Then
                       vipPrice = CDec(obj)
                   End If
               End Using
           End Using
       Catch
           ' Any failure in connecting, querying or converting falls back to the default price.
           vipPrice = 99D
       End Try

       ' Both labels are stretched to the full client width and centred, so text of any length
       ' stays centred.
       Label2.AutoSize = False
       Label2.TextAlign = ContentAlignment.MiddleCenter
       Label2.Width = Me.ClientSize.Width
       Label2.Left = 0
       ' F2 shows two decimals, e.g. 99 is shown as 99.00.
       Label2.Text = $"年度会员价格：{vipPrice:F2} 元"

       Label1.AutoSize = False
       Label1.TextAlign = ContentAlignment.MiddleCenter
       Label1.Width = Me.ClientSize.Width
       Label1.Left = 0
       Label1.Text = "微信/支付宝扫码，支付完成自动生效"

       failCount = 0

       ' The first poll comes about four seconds after load, from the two-second delay plus one
       ' interval; the QR download starts only after the timer, so polling can run while the image
       ' loads.
       Timer1.Interval = 2000
       Await Task.Delay(2000)
       Timer1.Start()

       Try
           ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
           Dim qrStream = Await http.GetStreamAsync(QrCodeUrl)
           ' On failure the error replaces the label text, and polling keeps running.
           Me.PictureBox1.Image = Image.FromStream(qrStream)
       Catch ex As Exception
           Me.Label1.Text = $"二维码加载失败：{ex.Message}"
       End Try

   End Sub

   Private Async Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
       If String.IsNullOrWhiteSpace(ApiQueryUrl) OrElse
          String.IsNullOrWhiteSpace(TradeOrderNo) Then Exit Sub

       ' The timer is stopped while the request awaits so ticks cannot overlap; every path below
       ' restarts it or disposes it.
       Timer1.Stop()

       Try
           Dim queryParams As String =
               $"trade_order_id={Uri.EscapeDataString(TradeOrderNo)}"
           If Not String.IsNullOrWhiteSpace(OpenOrderId) Then
               queryParams += $"&open_order_id={Uri.EscapeDataString(OpenOrderId)}"
           End If

           Dim response = Await http.GetAsync($"{ApiQueryUrl}?{queryParams}")

           ' A non-2xx status throws HttpRequestException, which counts toward the failure limit.
           response.EnsureSuccessStatusCode()
           Dim responseStr As String = Await response.Content.ReadAsStringAsync()

           Dim queryResult As OrderQueryModel =
JsonConvert.DeserializeObject(Of OrderQueryModel)(responseStr)

           ' Malformed JSON throws instead and is handled by the general catch.
           If queryResult Is Nothing Then
               Label1.Text = "数据解析失败，重试中..."
               Timer1.Start()
               Exit Sub
           End If

           If queryResult.code <> 0 Then
               Label1.Text = If(
                   String.IsNullOrWhiteSpace(queryResult.msg),
                   "查询失败(code≠0)",
                   queryResult.msg
               )
               Timer1.Start()
               Exit Sub
           End If

           If queryResult.data Is Nothing Then
               Label1.Text = "订单状态同步中..."
               Timer1.Start()
               Exit Sub
           End If

           ' A null or blank status is treated as not yet synchronised and retried.
           Dim statusValue As String = If(queryResult.data.status IsNot Nothing, queryResult.data.status.Trim(), "")
           If String.IsNullOrWhiteSpace(statusValue) Then
               Label1.Text = "订单状态同步中..."
               Timer1.Start()
               Exit Sub
           End If

           failCount = 0

           ' Upper-casing makes the match case-insensitive, so "od" is treated as "OD".
           Dim statusUpper As String = statusValue.ToUpper()
           Select Case statusUpper
               Case "OD"
                   ' Disposing the timer ensures no further ticks once the form is closing with
                   ' OK.
                   Timer1.Dispose()
                   Me.DialogResult = DialogResult.OK
                   Me.Close()
               Case "CD"
                   Timer1.Dispose()
                   MessageBox.Show("订单已取消", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                   Me.DialogResult = DialogResult.Cancel
                   Me.Close()
               ' Any other status keeps polling and shows the trimmed status as received.
               Case Else
                   Label1.Text = $"等待支付中（{statusValue}）"
                   Timer1.Start()
           End Select

       Catch ex As HttpRequestException
           failCount += 1
           Label1.Text = $"网络异常({failCount}/{MaxFailAllow})"

           ' E.g. the tenth failure shows 10/10 and closes the form with Cancel.
           If failCount >= MaxFailAllow Then
               Timer1.Dispose()
               MessageBox.Show("网络连接失败，请检查网络后重新下单", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Me.DialogResult = DialogResult.Cancel
               Me.Close()
           Else
               Timer1.Start()
           End If

       Catch ex As Exception
           ' Other errors retry on every tick and never touch failCount.
           Label1.Text = $"查询异常: {ex.Message}"
           Timer1.Start()
       End Try

   End Sub
End Class

   ''' <summary>
   ''' Newtonsoft binds these public fields by name to the JSON keys.
   ''' </summary>
   Public Class PayResultModel
       Public code As Integer
       Public msg As String
       Public data As PayDataModel
   End Class

   Public Class PayDataModel
       Public url_qrcode As String
       Public query_url As String
       Public open_order_id As String
   End Class

   ''' <summary>
   ''' The tick treats code 0 as success; debug is kept untyped.
   ''' </summary>
   Public Class OrderQueryModel
       Public code As Integer
       Public msg As String
       Public data As OrderData
       Public debug As Object
   End Class

   Public Class OrderData
       Public status As String
   End Class

   Public Class INIHelper
       ''' <summary>
       ''' Declare Unicode binds to the wide-character Win32 profile functions.
       ''' </summary>
       Private Declare Unicode Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
       Private Declare Unicode Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
       ''' <summary>
       ''' 写INI文件
       ''' </summary>
       ''' <param name="section">段</param>
       ''' <param name="key">键</param>
       ''' <param name="value">值</param>
       ''' <param name="iniPath">INI文件路径,如 app.Path & "\Data.ini"</param>
       Public Shared Sub WriteIni(section As String, key As String, value As String, iniPath As String)
           ' Per the Win32 API, passing Nothing as value removes the key.
           WritePrivateProfileString(section, key, value, iniPath)
       End Sub

       ''' <summary>
       ''' 读INI文件
       ''' </summary>
       ''' <param name="section">段</param>
       ''' <param name="key">键</param>
       ''' <param name="defaultValue">默认值</param>
       ''' <param name="iniPath">INI文件路径,如 app.Path & "\Data.ini"</param>
       Public Shared Function ReadIni(section As String, key As String, defaultValue As String, iniPath As String) As String
           ' Values longer than the 1024-character buffer come back truncated; a missing key
           ' yields the trimmed default.
           Dim RetVal As New System.Text.StringBuilder(1024)
           GetPrivateProfileString(section, key, defaultValue, RetVal, RetVal.Capacity, iniPath)
           Return RetVal.ToString.Trim
       End Function

   End Class
