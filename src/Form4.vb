Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Drawing.Drawing2D

''' <summary>
''' Settings window built almost entirely in code at load time. It restores a download folder from
''' set.ini, reads the user's VIP row and their latest downloads from MySQL, and lets the user pick
''' a new folder or pay for VIP. Payment goes through an HTTP order request and a QR dialog, and the
''' user row is updated in MySQL afterwards.
''' </summary>
Public Class Form4
    ' ==== INI配置参数 ====
    Private ReadOnly iniPath As String = Path.Combine(Application.StartupPath, "set.ini")
    ''' <summary>
    ''' The same section and key pair is read in Form4_Load and written in Button1_Click, so
    ''' changing either constant breaks restoring the saved folder.
    ''' </summary>
    Private Const INI_SECTION As String = "PathConfig"
    Private Const INI_KEY_FOLDER As String = "SelectFolder"

    ' ==== 数据库连接字符串 ====
    Private ReadOnly connStr As String = ConfigurationManager.ConnectionStrings("anquanDb").ConnectionString

    ' ==== 支付接口地址 ====
    Private ReadOnly PayApiUrl As String = ConfigurationManager.AppSettings("PayApiUrl")

    ' ==== 必须登录后传入用户名 ====
    Public Property LoginUserName As String = ""

    ' ==== 无边框窗体拖动 ====
    Private isDragging As Boolean = False
    ''' <summary>
    ''' This is the mouse position at left-button press, in the coordinates of whichever control
    ''' raised the event. Form_MouseMove measures the drag offset from it.
    ''' </summary>
    Private dragStart As Point

    ''' <summary>
    ''' Layout uses fixed pixel positions, and each later control is placed relative to the 540x720
    ''' size set first.
    ''' </summary>
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(540, 720)
        Me.BackColor = Color.FromArgb(245, 245, 250)
        Me.DoubleBuffered = True
        ' The region is computed from the current Width and Height, so it must run after the size
        ' is set, or the rounded outline would match the designer size instead.
        SetWindowRegion()

        ' ==== 创建关闭按钮 ====
        Dim btnClose As New Label()
        btnClose.Text = "✕"
        btnClose.Font = New Font("微软雅黑", 12, FontStyle.Bold)
        btnClose.ForeColor = Color.DarkGray
        btnClose.Cursor = Cursors.Hand
        btnClose.AutoSize = True
        ' The close glyph sits 35 pixels in from the right edge of the client area. Besides its
        ' Click handler, it also gets the drag handlers attached at the end of this method.
        btnClose.Location = New Point(Me.ClientSize.Width - 35, 10)
        AddHandler btnClose.Click, Sub(s2, ev) Me.Close()
        Me.Controls.Add(btnClose)

        ' ==== 标题 ====
        Dim lblTitle As New Label()
        lblTitle.Text = "设置中心"
        lblTitle.Font = New Font("微软雅黑", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(40, 40, 40)
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(20, 10)
        Me.Controls.Add(lblTitle)

        ' ==== 分隔线 ====
        Dim lineTop As New Label()
        lineTop.BorderStyle = BorderStyle.Fixed3D
        lineTop.Size = New Size(Me.ClientSize.Width - 40, 2)
        lineTop.Location = New Point(20, 45)
        Me.Controls.Add(lineTop)

        ' ==== 样式用户等级label ====
        If lblUserVip IsNot Nothing Then
            lblUserVip.Font = New Font("微软雅黑", 10, FontStyle.Bold)
            lblUserVip.ForeColor = Color.FromArgb(60, 60, 60)
            lblUserVip.AutoSize = True
            lblUserVip.Location = New Point(30, 60)
        End If

        ' ==== 样式TextBox1和保存路径按钮 ====
        If TextBox1 IsNot Nothing Then
            TextBox1.BorderStyle = BorderStyle.None
            TextBox1.Font = New Font("微软雅黑", 10)
            TextBox1.BackColor = Color.White
            TextBox1.ForeColor = Color.Black
            TextBox1.Size = New Size(340, 26)
            TextBox1.Location = New Point(4, 6)
            '------用Panel美化圆角边框------
            If Not (TypeOf TextBox1.Parent Is Panel AndAlso TextBox1.Parent.Tag IsNot Nothing _
               AndAlso TextBox1.Parent.Tag.ToString() = "RoundedPanel") Then
                ' The panel is 10 pixels wider than the textbox (340 + 10 = 350) and 14 pixels
                ' taller, giving room for the painted rounded border around it.
                Dim roundPanel As New Panel With {
            .Size = New Size(TextBox1.Width + 10, TextBox1.Height + 14),
            .Location = New Point(30, 100),
            .BackColor = Color.White,
            .TabStop = False,
            .Tag = "RoundedPanel"
        }
                AddHandler roundPanel.Paint, AddressOf RoundedPanel_Paint
                Me.Controls.Add(roundPanel)
                ' The textbox is removed from the form before being added to the panel. After the
                ' move, its location (5,7) is relative to the panel.
                Me.Controls.Remove(TextBox1)
                roundPanel.Controls.Add(TextBox1)
                TextBox1.Location = New Point(5, 7)
            End If
        End If

        If Button1 IsNot Nothing Then
            StyleButton(Button1, Color.FromArgb(24, 144, 255), Color.White)
            Button1.Size = New Size(100, 32)
            ' When TextBox1 sits in the panel, the button goes 10 pixels to its right: 30 + 350 +
            ' 10 = 390. It is centred vertically as (panel height − 32) \ 2 below the panel top.
            ' Otherwise it falls back to (380,100).
            Dim parentPanel = TryCast(TextBox1.Parent, Panel)
            If parentPanel IsNot Nothing Then
                Button1.Location = New Point(parentPanel.Location.X + parentPanel.Width + 10,
                                             parentPanel.Location.Y + (parentPanel.Height - Button1.Height) \ 2)
            Else
                Button1.Location = New Point(380, 100)
            End If
            Button1.Text = "选择路径"
        End If

        ' ==== 样式升级VIP按钮 ====
        If Button2 IsNot Nothing Then
            StyleButton(Button2, Color.FromArgb(255, 140, 0), Color.White)
            Button2.Size = New Size(160, 40)
            Button2.Location = New Point(30, 155)
            Button2.Font = New Font("微软雅黑", 10, FontStyle.Bold)
            Button2.Text = "升级VIP会员"
        End If

        ' ==== 下载记录标题 ====
        Dim lblRecent As New Label()
        lblRecent.Text = "最近下载记录（最近20条）"
        lblRecent.Font = New Font("微软雅黑", 10, FontStyle.Bold)
        lblRecent.ForeColor = Color.FromArgb(40, 40, 40)
        lblRecent.AutoSize = True
        lblRecent.Location = New Point(30, 210)
        Me.Controls.Add(lblRecent)

        ' ==== ListView1 样式/定位 ====
        '保证设计器的ListView1被使用
        If ListView1 IsNot Nothing Then
            ListView1.BackColor = Color.White
            ListView1.ForeColor = Color.Black
            ListView1.Font = New Font("微软雅黑", 9)
            ListView1.BorderStyle = BorderStyle.None
            ListView1.GridLines = True
            ListView1.FullRowSelect = True
            ListView1.View = View.Details
            ListView1.Size = New Size(Me.ClientSize.Width - 60, 450)
            ListView1.Location = New Point(30, 240)
            ListView1.Columns.Clear()
            ListView1.Columns.Add("序号", 50).TextAlign = HorizontalAlignment.Center
            ListView1.Columns.Add("资料名称", 280).TextAlign = HorizontalAlignment.Left
            ListView1.Columns.Add("下载日期", 120).TextAlign = HorizontalAlignment.Center
            ' DoubleBuffered is a protected member of Control, so it is set on the ListView
            ' through reflection with the NonPublic and Instance flags.
            Dim dbProp = GetType(Control).GetProperty("DoubleBuffered", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
            If dbProp IsNot Nothing Then dbProp.SetValue(ListView1, True, Nothing)
            ListView1.Visible = True
            ListView1.BringToFront()
        Else
            ' When there is no designer ListView, one is created with the same columns but a
            ' 360-pixel height. Assigning it to ListView1 lets LoadUserDownloadLog and the code
            ' below use it.
            Dim lv As New ListView()
            lv.Name = "ListView1"
            lv.Size = New Size(Me.ClientSize.Width - 60, 360)
            lv.Location = New Point(30, 240)
            lv.View = View.Details
            lv.FullRowSelect = True
            lv.GridLines = True
            lv.BackColor = Color.White
            lv.Font = New Font("微软雅黑", 9)
            lv.Columns.Add("序号", 50).TextAlign = HorizontalAlignment.Center
            lv.Columns.Add("资料名称", 280).TextAlign = HorizontalAlignment.Left
            lv.Columns.Add("下载日期", 120).TextAlign = HorizontalAlignment.Center
            Me.Controls.Add(lv)
            ListView1 = lv
        End If

        ' ==== 加载INI保存的下载目录 ====
        Dim savePath As String = INIHelper.ReadIni(INI_SECTION, INI_KEY_FOLDER, "", iniPath)
        ' A saved path is shown only if the folder still exists. Otherwise TextBox1 keeps its
        ' designer text.
        If Not String.IsNullOrEmpty(savePath) AndAlso IO.Directory.Exists(savePath) Then
            If TextBox1 IsNot Nothing Then TextBox1.Text = savePath
        End If

        ' ==== 显示线上VIP状态和到期日 ====
        RefreshUserVipLabel()

        ' ==== 查询并显示线上下载记录 ====
        If Not String.IsNullOrEmpty(LoginUserName) Then
            LoadUserDownloadLog()
        End If

        ' The list is raised again after loading so it is drawn above any control overlapping the
        ' area from y=240 down.
        If ListView1 IsNot Nothing Then
            ListView1.BringToFront()
        End If

        ' ==== 拖动事件 ====
        AddHandler Me.MouseDown, AddressOf Form_MouseDown
        AddHandler Me.MouseMove, AddressOf Form_MouseMove
        AddHandler Me.MouseUp, AddressOf Form_MouseUp
        ' Dragging works from the bare form, the title, the close glyph and the separator.
        ' Controls not in this list, such as the list and buttons, do not move the window.
        For Each ctrl As Control In {lblTitle, btnClose, lineTop}
            AddHandler ctrl.MouseDown, AddressOf Form_MouseDown
            AddHandler ctrl.MouseMove, AddressOf Form_MouseMove
            AddHandler ctrl.MouseUp, AddressOf Form_MouseUp
        Next
    End Sub

    ' ==== 拖动窗体 ====
    Private Sub Form_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only the left button starts a drag. MouseUp ends it for any button.
        If e.Button = MouseButtons.Left Then
            isDragging = True
            dragStart = e.Location
        End If
    End Sub

    Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs)
        If isDragging Then
            ' The form moves by the pointer's offset from dragStart. For example, press at
            ' (100,20) and a move to (110,25) shift the form 10 right and 5 down. The pointer
            ' stays at the same spot on the control, so dragStart needs no update.
            Me.Location = New Point(Me.Location.X + e.X - dragStart.X, Me.Location.Y + e.Y - dragStart.Y)
        End If
    End Sub

    Private Sub Form_MouseUp(sender As Object, e As MouseEventArgs)
        isDragging = False
    End Sub

    ' ==== 圆角窗体 ====
    Private Sub SetWindowRegion()
        ' The outline uses four quarter arcs, each in a 24x24 box at one corner, added clockwise
        ' from 180° at top-left through 270°, 0° and 90°. CloseFigure joins them with straight
        ' edges. For 540x720, the right-side boxes start at x=516 and the bottom ones at y=696.
        Dim radius As Integer = 12
        Using regionPath As New GraphicsPath()
            regionPath.AddArc(0, 0, radius * 2, radius * 2, 180, 90)
            regionPath.AddArc(Me.Width - radius * 2, 0, radius * 2, radius * 2, 270, 90)
            regionPath.AddArc(Me.Width - radius * 2, Me.Height - radius * 2, radius * 2, radius * 2, 0, 90)
            regionPath.AddArc(0, Me.Height - radius * 2, radius * 2, radius * 2, 90, 90)
            regionPath.CloseFigure()
            Me.Region = New Region(regionPath)
        End Using
    End Sub

    ' ==== 按钮美化函数 ====
    Private Sub StyleButton(btn As Button, btnBackColor As Color, btnForeColor As Color)
        ' Each call captures its own normal, lighter and darker colours in the lambdas below. The
        ' handlers are added on every call, so styling the same button twice stacks them.
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = btnBackColor
        btn.ForeColor = btnForeColor
        btn.Font = New Font("微软雅黑", 9, FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        Dim normalColor As Color = btnBackColor
        Dim lightColor As Color = ControlPaint.Light(btnBackColor, 0.2)
        Dim darkColor As Color = ControlPaint.Dark(btnBackColor, 0.1)
        AddHandler btn.MouseEnter, Sub(s, e) btn.BackColor = lightColor
        AddHandler btn.MouseLeave, Sub(s, e) btn.BackColor = normalColor
        AddHandler btn.MouseDown, Sub(s, e) btn.BackColor = darkColor
        ' Releasing the button restores the hover colour rather than the normal one, since the
        ' pointer is still over it. MouseLeave later restores the normal colour.
        AddHandler btn.MouseUp, Sub(s, e) btn.BackColor = lightColor
    End Sub

    ' ==== 圆角Panel边框绘制 ====
    Private Sub RoundedPanel_Paint(sender As Object, e As PaintEventArgs)
        ' The panel is cast from the Paint sender, so this handler only suits Panel controls.
        Dim pnl = CType(sender, Panel)
        With e.Graphics
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using fillBrush As New SolidBrush(pnl.BackColor)
                Using borderPath As New Drawing2D.GraphicsPath()
                    ' The rectangle is one pixel smaller than the panel so the 1-pixel border on
                    ' the right and bottom edges stays inside the drawable area.
                    Dim rect = New Rectangle(0, 0, pnl.Width - 1, pnl.Height - 1)
                    Dim r = 8
                    borderPath.AddArc(rect.X, rect.Y, r * 2, r * 2, 180, 90)
                    borderPath.AddArc(rect.X + rect.Width - r * 2, rect.Y, r * 2, r * 2, 270, 90)
                    borderPath.AddArc(rect.X + rect.Width - r * 2, rect.Y + rect.Height - r * 2, r * 2, r * 2, 0, 90)
                    borderPath.AddArc(rect.X, rect.Y + rect.Height - r * 2, r * 2, r * 2, 90, 90)
                    borderPath.CloseFigure()
                    ' The path is filled with the panel's own BackColor first, then stroked in
                    ' light grey, using the same 8-pixel corner radius for both.
                    .FillPath(fillBrush, borderPath)
                    Using borderPen As New Pen(Color.FromArgb(210, 210, 210), 1)
                        .DrawPath(borderPen, borderPath)
                    End Using
                End Using
            End Using
        End With
    End Sub


    ' ==== 刷新用户VIP状态和到期日 ====
    Private Sub RefreshUserVipLabel()
        ' An empty user name never reaches the database.
        If String.IsNullOrEmpty(LoginUserName) Then
            lblUserVip.Text = "未登录用户"
            Return
        End If
        Try
            Using conn As New MySqlConnection(connStr)
                Dim sql As String = "SELECT vip, enddate FROM yonghu WHERE name=@uname LIMIT 1"
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@uname", LoginUserName)
                    conn.Open()
                    Dim reader As MySqlDataReader = cmd.ExecuteReader()
                    ' The query has LIMIT 1, so at most one row for the name is read.
                    If reader.Read() Then
                        Dim vip As Integer = CInt(reader("vip"))
                        Dim endDate As String = reader("enddate").ToString()
                        ' A vip value of 0 means free and permanent. Any other value formats
                        ' enddate as a date. An empty or unparsable enddate throws, and the Catch
                        ' below reports it.
                        If vip = 0 Then
                            lblUserVip.Text = $"当前账号：{LoginUserName} | 免费用户，永久"
                        Else
                            Dim dt As DateTime = Convert.ToDateTime(endDate)
                            lblUserVip.Text = $"当前账号：{LoginUserName} | 正式用户，有效期至{dt:yyyy年MM月dd日}"
                        End If
                    Else
                        lblUserVip.Text = $"当前账号：{LoginUserName} | 用户信息不存在"
                    End If
                    reader.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Any error, whether connection, query or date conversion, appears in the label text
            ' instead of a dialog, so the form still opens.
            lblUserVip.Text = $"用户等级读取失败：{ex.Message}"
        End Try
    End Sub

    ' ==== 查询用户下载记录 ====
    Private Sub LoadUserDownloadLog()
        ' Load calls this only when LoginUserName is non-empty. The list is cleared before
        ' querying, so rows from an earlier load never mix in.
        If ListView1 Is Nothing Then Exit Sub
        ListView1.Items.Clear()
        Try
            Using conn As New MySqlConnection(connStr)
                ' Rows come newest first with at most 20 returned, matching the "最近20条" heading
                ' added in Form4_Load.
                Dim sql As String = "SELECT title, downdate FROM downlist WHERE name=@username ORDER BY downdate DESC LIMIT 20"
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@username", LoginUserName)
                    conn.Open()
                    Dim reader As MySqlDataReader = cmd.ExecuteReader()
                    ' The row number counts from 1, so the first column runs 1 to 20 no matter
                    ' what values the table stores.
                    Dim idx As Integer = 1
                    While reader.Read()
                        Dim item As New ListViewItem(idx.ToString())
                        item.SubItems.Add(reader("title").ToString())
                        ' A NULL downdate cannot convert to a date. It throws, the Catch shows an
                        ' error dialog, and any rows added before it stay in the list.
                        Dim downDate As Date = Convert.ToDateTime(reader("downdate"))
                        item.SubItems.Add(downDate.ToString("yyyy年MM月dd日"))
                        ListView1.Items.Add(item)
                        idx += 1
                    End While
                    reader.Close()
                End Using
            End Using
            ' When no rows arrive, a single grey placeholder item fills the first column only.
            If ListView1.Items.Count = 0 Then
                ListView1.Items.Add("暂无下载记录").ForeColor = Color.Gray
            End If
        Catch ex As Exception
            MessageBox.Show("加载下载记录失败：" & ex.Message, "数据错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ==== 浏览按钮：选择本地下载目录并保存到INI ====
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The folder dialog opens at the current textbox folder only when that folder exists.
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "请选择文件下载保存文件夹"
            If Not String.IsNullOrEmpty(TextBox1.Text) AndAlso IO.Directory.Exists(TextBox1.Text) Then
                dlg.SelectedPath = TextBox1.Text
            End If
            If dlg.ShowDialog() = DialogResult.OK Then
                Dim savePath As String = dlg.SelectedPath
                TextBox1.Text = savePath
                ' 写入INI
                INIHelper.WriteIni(INI_SECTION, INI_KEY_FOLDER, savePath, iniPath)
                MessageBox.Show("下载保存路径已保存！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ' ==== 升级VIP按钮（发起订单并弹窗扫码） ====
    Private Async Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Payment requires a logged-in name, because the name goes into both the order id and the
        ' database update.
        If String.IsNullOrWhiteSpace(LoginUserName) Then
            MessageBox.Show("请先登录账号！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' -------- 生成订单号（带用户+时间+随机）--------
        Dim rng = New Random()
        ' The order id has the form VIP_<user>_<yyyyMMddHHmmss>_<n>. Random.Next excludes its
        ' upper bound, so n runs from 100000 to 999998.
        Dim tradeOrderId As String = $"VIP_{LoginUserName}_{DateTime.Now:yyyyMMddHHmmss}_{rng.Next(100000, 999999)}"
        ' These two fields are serialised as a JSON object and posted as the body.
        Dim postData As New Dictionary(Of String, String) From {
         {"username", LoginUserName},
         {"trade_order_id", tradeOrderId}
    }

        Try
            Using client As New HttpClient()
                ' If the 15-second timeout expires, HttpClient throws, and the outer Catch reports
                ' it as a network error.
                client.Timeout = TimeSpan.FromSeconds(15)
                Dim jsonPayload = JsonConvert.SerializeObject(postData)
                Dim httpContent = New StringContent(jsonPayload, Encoding.UTF8, "application/json")
                Dim response = Await client.PostAsync(PayApiUrl, httpContent)
                Dim respStr = Await response.Content.ReadAsStringAsync()
                ' The response body is read before the status check so a failing status can show
                ' the server's text.
                If Not response.IsSuccessStatusCode Then
                    MessageBox.Show($"服务器返回异常码：{response.StatusCode}，详情：{respStr}", "支付接口失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim resultObj = JsonConvert.DeserializeObject(Of PayResultModel)(respStr)
                ' A code of 0 means the order was created. Any other code shows msg and stops
                ' before the QR dialog opens.
                If resultObj.code <> 0 Then
                    MessageBox.Show($"创建订单失败：{resultObj.msg}", "支付错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' The QR dialog receives the local order id and the three values returned in data.
                ' Only a DialogResult of OK leads to the membership update.
                Dim qrForm As New frmPayQr()
                qrForm.TradeOrderNo = tradeOrderId
                qrForm.OpenOrderId = resultObj.data.open_order_id
                qrForm.QrCodeUrl = resultObj.data.url_qrcode
                qrForm.ApiQueryUrl = resultObj.data.query_url
                If qrForm.ShowDialog() = DialogResult.OK Then
                    Try
                        Using conn As New MySqlConnection(connStr)
                            ' The update sets vip to 1, startdate to today and enddate to today
                            ' plus one year, counted from CURDATE().
                            Dim sql As String = "UPDATE yonghu 
                            SET vip=1, startdate=CURDATE(), enddate=DATE_ADD(CURDATE(), INTERVAL 1 YEAR) 
                            WHERE name=@uname LIMIT 1"
                            Using cmd As New MySqlCommand(sql, conn)
                                cmd.Parameters.AddWithValue("@uname", LoginUserName)
                                conn.Open()
                                cmd.ExecuteNonQuery()
                            End Using
                        End Using
                    Catch exLic As Exception
                        ' A database error is shown here, and execution then continues to the
                        ' label refresh and the success message below.
                        MessageBox.Show($"会员权限更新失败：{exLic.Message}，请联系管理员", "警告", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                    ' The label is read back from the database, so it reflects whatever enddate
                    ' the table now holds.
                    RefreshUserVipLabel()
                    MessageBox.Show("会员升级成功，有效期已延长一年！", "恭喜", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The dialog is disposed after it closes, whatever its result was.
                qrForm.Dispose()
            End Using
        Catch ex As Exception
            MessageBox.Show($"发起支付异常：{ex.Message}", "网络错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
