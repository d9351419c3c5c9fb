Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Http
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Registration dialog that builds its whole UI at load time and validates four inputs. It then
''' looks up the caller's address and checks the yonghu table for a duplicate address, email and
''' name before inserting a row with the hashed password. On success it exposes the name through
''' RegisteredUserName and closes with DialogResult.OK.
''' </summary>
Public Class Form3

    ''' <summary>
    ''' Read once when the form is constructed; if the "anquanDb" entry is absent the indexer
    ''' returns Nothing and construction throws.
    ''' </summary>
    Private ReadOnly connStr As String = ConfigurationManager.ConnectionStrings("anquanDb").ConnectionString
    ''' <summary>
    ''' Stays empty until a registration succeeds; a caller reads it after the dialog returns OK.
    ''' </summary>
    Public Property RegisteredUserName As String = ""

    ''' <summary>
    ''' Created in Form3_Load rather than by the designer; because the fields are WithEvents, the
    ''' Handles clauses on btnRegister_Click and btnReset_Click attach when the buttons are
    ''' assigned.
    ''' </summary>
    Private WithEvents txtUser, txtPwd, txtPwdConfirm, txtEmail As TextBox
    Private WithEvents btnRegister, btnReset As Button
    ''' <summary>
    ''' Each panel draws the rounded white frame around one text box and forwards clicks on its
    ''' margin to that box.
    ''' </summary>
    Private pnlUser, pnlPwd, pnlPwdConfirm, pnlEmail As Panel

    ''' <summary>
    ''' Drag state for the borderless window: set on left mouse down and cleared on mouse up.
    ''' </summary>
    Private isDragging As Boolean = False
    ''' <summary>
    ''' Cursor position in client coordinates at mouse down, used as the anchor so the form moves by
    ''' the cursor's offset from it.
    ''' </summary>
    Private dragStart As Point

    ' 加密、查重、插入、IP获取、邮箱查重逻辑
    Private Function GetMD5Hash(inputStr As String) As String
        ' Hashes the UTF-8 bytes and renders each of the 16 bytes as two lowercase hex digits,
        ' giving the 32-character string stored in the password column.
        Using md5Hash As MD5 = MD5.Create()
            Dim arrHash() As Byte = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(inputStr))
            Dim sb As New StringBuilder()
            For Each t As Byte In arrHash
                sb.Append(t.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Parameterized COUNT over yonghu; exceptions from opening or querying propagate to the Try
    ''' block in btnRegister_Click.
    ''' </summary>
    Private Function CheckUserNameExist(name As String) As Boolean
        Using conn = New MySqlConnection(connStr)
            Const sql As String = "SELECT COUNT(*) FROM yonghu WHERE name=@name"
            Using cmd = New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@name", name)
                conn.Open()
                ' COUNT(*) comes back as a 64-bit value that CInt narrows; any count above zero
                ' means the name is taken.
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike the check functions, this one catches its own exceptions, shows them and returns
    ''' False, so the caller only sees success or failure.
    ''' </summary>
    Private Function InsertUser(name As String, md5Pwd As String, mail As String, ip As String) As Boolean
        Try
            Using conn = New MySqlConnection(connStr)
                Const sql As String = "INSERT INTO yonghu(name, password, email, ipdizhi) VALUES(@name, @pwd, @email, @ip)"
                Using cmd = New MySqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@pwd", md5Pwd)
                    cmd.Parameters.AddWithValue("@email", mail)
                    cmd.Parameters.AddWithValue("@ip", ip)
                    conn.Open()
                    ' True when at least one row was inserted.
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show("数据库操作异常：" & ex.Message, "数据库错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries each address echo service in order and returns the first plausible reply. If all of
    ''' them fail, it falls back to the first IPv4 address of the local host, and it returns an
    ''' empty string when that fails too.
    ''' </summary>
    Private Function GetClientIP() As String
        Dim ipServices As String() = {
            "https://api.ip.sb/ip",
            "https://ifconfig.me/ip",
            "http://checkip.amazonaws.com",
            "https://ipinfo.io/ip"
        }
        ' One client serves all attempts; its 3-second timeout and the per-request token both
        ' bound each call, so the loop waits about 12 seconds at most before the fallback.
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(3)
            For Each svc In ipServices
                Try
                    Dim ipStr As String
                    Using cts As New CancellationTokenSource(3000)
                        ' Blocks the UI thread on the async calls; a non-success status throws
                        ' from EnsureSuccessStatusCode and moves on to the next service.
                        ipStr = client.GetAsync(svc, cts.Token).GetAwaiter.GetResult().EnsureSuccessStatusCode().Content.ReadAsStringAsync().GetAwaiter.GetResult()
                    End Using
                    Dim ip As String = ipStr.Trim()
                    If Not String.IsNullOrEmpty(ip) AndAlso ip.Length >= 7 AndAlso ip <> "::1" Then
                        Return ip
                    End If
                Catch ex As Exception
                    ' Timeouts, name-resolution failures and HTTP errors are all swallowed so that
                    ' the next service is tried.
                    Continue For
                End Try
            Next
        End Using
        Try
            ' Resolves the machine's own name and takes the first IPv4 entry, which may be a LAN
            ' address rather than the public one.
            Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
            For Each addr As System.Net.IPAddress In host.AddressList
                If addr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    Return addr.ToString()
                End If
            Next
        Catch ex As Exception
        End Try
        ' The empty string signals that every attempt failed; btnRegister_Click treats it as
        ' "address unavailable".
        Return ""
    End Function

    ''' <summary>
    ''' Counts rows already registered from this address; the caller refuses registration when any
    ''' exist, which allows one account per address.
    ''' </summary>
    Private Function CheckIPExist(ip As String) As Boolean
        Using conn = New MySqlConnection(connStr)
            Const sql As String = "SELECT COUNT(*) FROM yonghu WHERE ipdizhi=@ip"
            Using cmd = New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@ip", ip)
                conn.Open()
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Exact lookup on the email as entered, already trimmed by GetText.
    ''' </summary>
    Private Function CheckEmailExist(email As String) As Boolean
        Using conn = New MySqlConnection(connStr)
            Const sql As String = "SELECT COUNT(*) FROM yonghu WHERE email=@email"
            Using cmd = New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@email", email)
                conn.Open()
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ' ==============================================
    ' 仿登录框 白蓝极简风格
    ' ==============================================
    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ToList snapshots the collection so that removing controls inside the loop does not break
        ' the enumeration. The designer-placed TextBox1–4 and Button1–2 are removed and disposed,
        ' leaving only the controls built below.
        For Each ctl As Control In Controls.OfType(Of Control).ToList()
            If ctl.Name = "TextBox1" OrElse ctl.Name = "TextBox2" OrElse
               ctl.Name = "TextBox3" OrElse ctl.Name = "TextBox4" OrElse
               ctl.Name = "Button1" OrElse ctl.Name = "Button2" Then
                Controls.Remove(ctl)
                ctl.Dispose()
            End If
        Next

        ' With no border the window has no title bar, which is why the custom close label and the
        ' mouse-drag handlers exist.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(400, 520)
        BackColor = Color.FromArgb(245, 245, 250)
        DoubleBuffered = True
        ' Must run after Size is set, because SetWindowRegion reads Width and Height to place the
        ' corner arcs.
        SetWindowRegion()

        ' 顶部自定义关闭按钮
        Dim closeLabel As New Label()
        closeLabel.Text = "✕"
        closeLabel.Font = New Font("微软雅黑", 12, FontStyle.Bold)
        closeLabel.ForeColor = Color.DarkGray
        closeLabel.Cursor = Cursors.Hand
        closeLabel.AutoSize = True
        ' Placed 35 pixels in from the right edge of the client area.
        closeLabel.Location = New Point(ClientSize.Width - 35, 8)
        AddHandler closeLabel.Click, Sub(s, ev) Close()
        Controls.Add(closeLabel)

        ' 标题栏
        Dim lblTitle As New Label()
        lblTitle.Text = "新用户注册"
        lblTitle.Font = New Font("微软雅黑", 16, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(40, 40, 40)
        lblTitle.AutoSize = True
        ' PreferredWidth gives the text width before layout, so the title is centered
        ' horizontally; integer division keeps the x position whole.
        lblTitle.Location = New Point((ClientSize.Width - lblTitle.PreferredWidth) \ 2, 50)
        Controls.Add(lblTitle)

        Dim lblSub As New Label()
        lblSub.Text = "加入 VIP 资料库"
        lblSub.Font = New Font("微软雅黑", 9)
        lblSub.ForeColor = Color.Gray
        lblSub.AutoSize = True
        lblSub.Location = New Point((ClientSize.Width - lblSub.PreferredWidth) \ 2, 80)
        Controls.Add(lblSub)

        ' ==========================================
        ' 用户名（位置 x:45, y:120）
        ' ==========================================
        pnlUser = CreateRoundedPanel(New Point(45, 120), New Size(310, 42))
        ' The rows sit 55 pixels apart (120, 175, 230, 285) and are each 42 high, which leaves a
        ' 13-pixel gap between them.
        txtUser = CreateInnerTextBox("用户名", False)
        pnlUser.Controls.Add(txtUser)
        ' Clicking the panel margin around the borderless text box still focuses the input.
        AddHandler pnlUser.Click, Sub(s, ev) txtUser.Focus()
        Controls.Add(pnlUser)

        ' ==========================================
        ' 密码（位置 x:45, y:175）
        ' ==========================================
        pnlPwd = CreateRoundedPanel(New Point(45, 175), New Size(310, 42))
        ' True makes the box switch to masked input once its hint is cleared.
        txtPwd = CreateInnerTextBox("密码（至少6位）", True)
        pnlPwd.Controls.Add(txtPwd)
        AddHandler pnlPwd.Click, Sub(s, ev) txtPwd.Focus()
        Controls.Add(pnlPwd)

        ' ==========================================
        ' 确认密码（位置 x:45, y:230）
        ' ==========================================
        pnlPwdConfirm = CreateRoundedPanel(New Point(45, 230), New Size(310, 42))
        txtPwdConfirm = CreateInnerTextBox("确认密码", True)
        pnlPwdConfirm.Controls.Add(txtPwdConfirm)
        AddHandler pnlPwdConfirm.Click, Sub(s, ev) txtPwdConfirm.Focus()
        Controls.Add(pnlPwdConfirm)

        ' ==========================================
        ' 邮箱（位置 x:45, y:285）
        ' ==========================================
        pnlEmail = CreateRoundedPanel(New Point(45, 285), New Size(310, 42))
        txtEmail = CreateInnerTextBox("电子邮箱", False)
        pnlEmail.Controls.Add(txtEmail)
        AddHandler pnlEmail.Click, Sub(s, ev) txtEmail.Focus()
        Controls.Add(pnlEmail)

        ' ==========================================
        ' 注册按钮（位置 x:45, y:345）
        ' ==========================================
        btnRegister = New Button()
        btnRegister.FlatStyle = FlatStyle.Flat
        btnRegister.FlatAppearance.BorderSize = 0
        btnRegister.BackColor = Color.FromArgb(24, 144, 255)
        btnRegister.ForeColor = Color.White
        btnRegister.Font = New Font("微软雅黑", 11, FontStyle.Bold)
        btnRegister.Text = "注  册"
        btnRegister.Size = New Size(310, 42)
        btnRegister.Location = New Point(45, 345)
        btnRegister.Cursor = Cursors.Hand
        btnRegister.FlatAppearance.MouseOverBackColor = Color.FromArgb(64, 169, 255)
        btnRegister.FlatAppearance.MouseDownBackColor = Color.FromArgb(0, 102, 204)
        Controls.Add(btnRegister)

        ' ==========================================
        ' 重置按钮（位置 x:45, y:395）
        ' ==========================================
        btnReset = New Button()
        btnReset.FlatStyle = FlatStyle.Flat
        btnReset.FlatAppearance.BorderSize = 0
        btnReset.BackColor = Color.White
        btnReset.ForeColor = Color.FromArgb(24, 144, 255)
        btnReset.Font = New Font("微软雅黑", 11, FontStyle.Regular)
        btnReset.Text = "重  置"
        btnReset.Size = New Size(310, 42)
        btnReset.Location = New Point(45, 395)
        btnReset.Cursor = Cursors.Hand
        btnReset.FlatAppearance.MouseOverBackColor = Color.FromArgb(240, 248, 255)
        btnReset.FlatAppearance.MouseDownBackColor = Color.FromArgb(230, 240, 250)
        Controls.Add(btnReset)

        Dim line As New Label()
        line.BorderStyle = BorderStyle.Fixed3D
        line.Size = New Size(290, 2)
        line.Location = New Point(55, 450)
        Controls.Add(line)

        txtUser.Focus()
    End Sub

    ' ==================== 工具方法 ====================
    Private Function CreateRoundedPanel(loc As Point, sz As Size) As Panel
        ' Panels get no border of their own; the outline comes entirely from RoundedPanel_Paint.
        Dim p As New Panel()
        p.Size = sz
        p.Location = loc
        p.BackColor = Color.White
        ' Keeps the tab order on the inner text boxes rather than on the frames.
        p.TabStop = False
        AddHandler p.Paint, AddressOf RoundedPanel_Paint
        Return p
    End Function

    ' ==================== 输入框（带占位提示）====================
    Private Function CreateInnerTextBox(placeholder As String, isPassword As Boolean) As TextBox
        ' Placeholder state is tracked in Tag: "placeholder" means the shown text is the hint, for
        ' which GetText returns an empty string, and any other Tag means real input.
        Dim t As New TextBox()
        t.BorderStyle = BorderStyle.None
        t.Font = New Font("微软雅黑", 11)
        ' A width of 270 at x 20 inside the 310-wide panel leaves 20 pixels on each side; y 8
        ' roughly centers the 26-high box in the 42-high panel.
        t.Size = New Size(270, 26)
        t.Location = New Point(20, 8)
        t.BackColor = Color.White
        t.ForeColor = Color.Gray
        t.Text = placeholder
        t.Tag = "placeholder"

        If isPassword Then
            ' On focus the hint is cleared, and masking switches on only at this point so that the
            ' hint itself stays readable.
            AddHandler t.Enter, Sub(s, ev)
                                    If t.Tag.ToString() = "placeholder" Then
                                        t.Text = ""
                                        t.ForeColor = Color.Black
                                        t.UseSystemPasswordChar = True
                                        t.Tag = ""
                                    End If
                                End Sub
            ' On leaving with only whitespace, masking is turned off before the hint is restored,
            ' so the hint does not appear as dots.
            AddHandler t.Leave, Sub(s, ev)
                                    If String.IsNullOrWhiteSpace(t.Text) Then
                                        t.UseSystemPasswordChar = False
                                        t.Text = placeholder
                                        t.ForeColor = Color.Gray
                                        t.Tag = "placeholder"
                                    End If
                                End Sub
        Else
            ' The same hint logic without masking, used for the user name and email boxes.
            AddHandler t.Enter, Sub(s, ev)
                                    If t.Tag.ToString() = "placeholder" Then
                                        t.Text = ""
                                        t.ForeColor = Color.Black
                                        t.Tag = ""
                                    End If
                                End Sub
            AddHandler t.Leave, Sub(s, ev)
                                    If String.IsNullOrWhiteSpace(t.Text) Then
                                        t.Text = placeholder
                                        t.ForeColor = Color.Gray
                                        t.Tag = "placeholder"
                                    End If
                                End Sub
        End If
        Return t
    End Function

    ''' <summary>
    ''' Fills a rounded rectangle of radius 10 in the panel's back color, then strokes a light gray
    ''' 1-pixel outline; all four panels share this handler.
    ''' </summary>
    Private Sub RoundedPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim p As Panel = CType(sender, Panel)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using brush As SolidBrush = New SolidBrush(p.BackColor)
            Using path As GraphicsPath = New GraphicsPath()
                ' Width and height are reduced by one so that the right and bottom strokes fall
                ' inside the client area.
                Dim rect As Rectangle = New Rectangle(0, 0, p.Width - 1, p.Height - 1)
                Dim radius As Integer = 10
                ' Four 90-degree arcs run clockwise from the top-left corner at 180°, 270°, 0° and
                ' 90°, and CloseFigure joins them with straight sides. For the 310x42 panel, the
                ' top-right arc box starts at x 309 - 20 = 289.
                path.AddArc(rect.X, rect.Y, radius * 2, radius * 2, 180, 90)
                path.AddArc(rect.X + rect.Width - radius * 2, rect.Y, radius * 2, radius * 2, 270, 90)
                path.AddArc(rect.X + rect.Width - radius * 2, rect.Y + rect.Height - radius * 2, radius * 2, radius * 2, 0, 90)
                path.AddArc(rect.X, rect.Y + rect.Height - radius * 2, radius * 2, radius * 2, 90, 90)
                path.CloseFigure()
                g.FillPath(brush, path)

                Using pen As Pen = New Pen(Color.FromArgb(210, 210, 210), 1)
                    g.DrawPath(pen, path)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clips the form to a rounded rectangle of radius 12; pixels outside the path are neither
    ''' drawn nor receive mouse input. For a 400x520 form, the bottom-right arc box starts at (376,
    ''' 496).
    ''' </summary>
    Private Sub SetWindowRegion()
        Dim r As Integer = 12
        Using path As GraphicsPath = New GraphicsPath()
            path.AddArc(0, 0, r * 2, r * 2, 180, 90)
            path.AddArc(Width - r * 2, 0, r * 2, r * 2, 270, 90)
            path.AddArc(Width - r * 2, Height - r * 2, r * 2, r * 2, 0, 90)
            path.AddArc(0, Height - r * 2, r * 2, r * 2, 90, 90)
            path.CloseFigure()
            Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Only presses on the form's own surface start a drag; presses on child controls go to those
    ''' controls.
    ''' </summary>
    Private Sub Form3_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            isDragging = True
            dragStart = e.Location
        End If
    End Sub

    Private Sub Form3_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        If isDragging Then
            ' The offset from the anchor is the distance moved. For example, pressing at (100, 20)
            ' and moving to (130, 25) shifts the form 30 right and 5 down, which puts the cursor
            ' back at the anchor point.
            Location = New Point(Location.X + e.X - dragStart.X, Location.Y + e.Y - dragStart.Y)
        End If
    End Sub

    Private Sub Form3_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        isDragging = False
    End Sub

    ' ==================== 注册按钮事件 ====================
    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        ' GetText returns "" for fields still showing their hint, so the emptiness checks below
        ' also catch untouched fields; all values are trimmed.
        Dim regUser As String = GetText(txtUser)
        Dim regPwd As String = GetText(txtPwd)
        Dim regPwdConfirm As String = GetText(txtPwdConfirm)
        Dim regEmail As String = GetText(txtEmail)
        Dim regIP As String
        Dim md5Pwd As String

        If String.IsNullOrEmpty(regUser) Then
            MessageBox.Show("用户名不能为空！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtUser.Focus()
            Exit Sub
        End If
        If String.IsNullOrEmpty(regPwd) Then
            MessageBox.Show("密码不能为空！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtPwd.Focus()
            Exit Sub
        End If
        If String.IsNullOrEmpty(regPwdConfirm) Then
            MessageBox.Show("请输入确认密码！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtPwdConfirm.Focus()
            Exit Sub
        End If
        If String.IsNullOrEmpty(regEmail) Then
            MessageBox.Show("邮箱不能为空！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtEmail.Focus()
            Exit Sub
        End If

        Dim emailReg As New Regex("^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,}$")
        If Not emailReg.IsMatch(regEmail) Then
            MessageBox.Show("邮箱格式不正确，请输入合法邮箱！", "邮箱校验失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Clear followed by ResetPlaceholder restores the hint and Tag, so GetText reports the
            ' field as empty again.
            txtEmail.Clear()
            ResetPlaceholder(txtEmail, "电子邮箱")
            txtEmail.Focus()
            Exit Sub
        End If
        ' The network lookup runs before any password checks, so password errors are reported only
        ' after it succeeds.
        regIP = GetClientIP()
        If String.IsNullOrEmpty(regIP) OrElse regIP = "0.0.0.0" Then
            MessageBox.Show("无法获取您的网络地址，请检查网络连接后重试。", "IP获取失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Wraps the three database lookups; any connection or query exception stops registration
        ' with the message below.
        Try
            If CheckIPExist(regIP) Then
                MessageBox.Show("你已注册过账号，请勿恶意注册！", "注册限制", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If CheckEmailExist(regEmail) Then
                MessageBox.Show("该邮箱已被其他账号使用，请更换邮箱！", "注册限制", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtEmail.Clear()
                ResetPlaceholder(txtEmail, "电子邮箱")
                txtEmail.Focus()
                Exit Sub
            End If
            If regPwd <> regPwdConfirm Then
                MessageBox.Show("两次输入的密码不一致，请重新输入！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ResetPasswordField(txtPwd, "密码（至少6位）")
                ResetPasswordField(txtPwdConfirm, "确认密码")
                txtPwd.Focus()
                Exit Sub
            End If
            Dim weakPwdList As New List(Of String) From {"123456", "666666", "888888", "000000", "111111", "123123", "654321", "abc123"}
            ' Fails on an exact match against the short list or on fewer than 6 characters after
            ' trimming; "12345" fails on length and "123456" on the list.
            If weakPwdList.Contains(regPwd) OrElse regPwd.Length < 6 Then
                MessageBox.Show("密码禁止使用简单弱密码，长度至少6位！", "密码校验失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ResetPasswordField(txtPwd, "密码（至少6位）")
                ResetPasswordField(txtPwdConfirm, "确认密码")
                txtPwd.Focus()
                Exit Sub
            End If
            If CheckUserNameExist(regUser) Then
                MessageBox.Show("该用户名已被注册，请更换用户名！", "重复注册", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtUser.Clear()
                ResetPlaceholder(txtUser, "用户名")
                txtUser.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("数据库操作异常：" & ex.Message, "数据库错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Only the hash is passed to InsertUser.
        md5Pwd = GetMD5Hash(regPwd)
        If InsertUser(regUser, md5Pwd, regEmail, regIP) Then
            MessageBox.Show("注册成功！即将跳转登录页面", "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
            RegisteredUserName = regUser
            ' Setting DialogResult before Close lets a caller using ShowDialog see OK and then
            ' read RegisteredUserName.
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show("注册失败，请检查数据库连接或重试！", "失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns every field to its hint state; the password boxes also drop their masking.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        ResetPlaceholder(txtUser, "用户名")
        ResetPasswordField(txtPwd, "密码（至少6位）")
        ResetPasswordField(txtPwdConfirm, "确认密码")
        ResetPlaceholder(txtEmail, "电子邮箱")
        txtUser.Focus()
    End Sub

    Private Function GetText(txt As TextBox) As String
        ' A Tag of Nothing counts as real input.
        If txt.Tag Is Nothing OrElse txt.Tag.ToString() <> "placeholder" Then
            Return txt.Text.Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Sets only the text, color and Tag and leaves masking untouched, which is why password boxes
    ''' go through ResetPasswordField.
    ''' </summary>
    Private Sub ResetPlaceholder(txt As TextBox, placeholder As String)
        txt.Text = placeholder
        txt.ForeColor = Color.Gray
        txt.Tag = "placeholder"
    End Sub

    ''' <summary>
    ''' Unmasks first so that the restored hint is readable.
    ''' </summary>
    Private Sub ResetPasswordField(txt As TextBox, placeholder As String)
        txt.UseSystemPasswordChar = False
        ResetPlaceholder(txt, placeholder)
    End Sub

End Class
