Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.Text

Public Class Form2
    ''' <summary>
    ''' Read once when the form is constructed from the "anquanDb" entry in the application's
    ''' connection strings; if that entry is absent, ConnectionStrings returns Nothing and creating
    ''' the form throws.
    ''' </summary>
    Private ReadOnly connStr As String = ConfigurationManager.ConnectionStrings("anquanDb").ConnectionString
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses further down attach only when Form2_Load assigns
    ''' these fields; before that the handlers are not connected.
    ''' </summary>
    Private WithEvents txtUser As TextBox
    Private WithEvents txtPwd As TextBox
    Private WithEvents btnLogin As Button
    Private WithEvents btnRegister As Button
    Private pnlUser As Panel
    Private pnlPwd As Panel
    ''' <summary>
    ''' Drag state for moving the borderless window: set on left-button press, read on every mouse
    ''' move, and cleared on release.
    ''' </summary>
    Private isDragging As Boolean = False
    Private dragStart As Point

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input and writes each of the 16 digest bytes as two lowercase
    ''' hex digits (a byte of 10 becomes "0a"), giving a 32-character string that the login query
    ''' compares with the stored password column.
    ''' </summary>
    Private Function GetMD5Hash(inputStr As String) As String
        Using md5 As MD5 = MD5.Create()
            Dim bytes As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(inputStr))
            Dim sb As New StringBuilder()
            For Each b In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ToList takes a snapshot so that removing controls inside the loop does not change the
        ' collection being enumerated; the four named controls are removed and replaced by the
        ' controls built below.
        For Each ctrl As Control In Me.Controls.OfType(Of Control)().ToList()
            If ctrl.Name = "TextBox1" OrElse ctrl.Name = "TextBox2" OrElse ctrl.Name = "Button1" OrElse ctrl.Name = "Button2" Then
                Me.Controls.Remove(ctrl)
                ctrl.Dispose()
            End If
        Next

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(380, 450)
        Me.BackColor = Color.FromArgb(245, 245, 250)
        Me.DoubleBuffered = True
        SetWindowRegion()

        Dim closeBtn As New Label With {
            .Text = "✕",
            .Font = New Font("微软雅黑", 12, FontStyle.Bold),
            .ForeColor = Color.DarkGray,
            .Cursor = Cursors.Hand,
            .AutoSize = True,
            .Location = New Point(Me.ClientSize.Width - 35, 8)
        }
        AddHandler closeBtn.Click, Sub(s, ev) Me.Close()
        Me.Controls.Add(closeBtn)

        Dim titleLbl As New Label With {
            .Text = "VIP 资料库",
            .Font = New Font("微软雅黑", 16, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 40, 40),
            .AutoSize = True
        }
        ' Centres the label horizontally with the width the text needs; for example, a preferred
        ' width of 120 in the 380-pixel client area gives x = (380 - 120) \ 2 = 130.
        titleLbl.Location = New Point((Me.ClientSize.Width - titleLbl.PreferredWidth) \ 2, 50)
        Me.Controls.Add(titleLbl)

        Dim subTitleLbl As New Label With {
            .Text = "安全资料下载平台",
            .Font = New Font("微软雅黑", 9),
            .ForeColor = Color.Gray,
            .AutoSize = True
        }
        subTitleLbl.Location = New Point((Me.ClientSize.Width - subTitleLbl.PreferredWidth) \ 2, 80)
        Me.Controls.Add(subTitleLbl)

        ' Each text box sits inside a white rounded panel that draws the visible border, so the
        ' box itself can have no border.
        pnlUser = CreateRoundedPanel(New Point(40, 130), New Size(300, 42))
        txtUser = CreateInnerTextBox("请输入用户名", False)
        pnlUser.Controls.Add(txtUser)
        ' A click on the panel margin around the text box moves focus into the box, so the whole
        ' rounded field acts as one input.
        AddHandler pnlUser.Click, Sub(s, ev) txtUser.Focus()
        Me.Controls.Add(pnlUser)

        pnlPwd = CreateRoundedPanel(New Point(40, 190), New Size(300, 42))
        txtPwd = CreateInnerTextBox("请输入密码", True)
        pnlPwd.Controls.Add(txtPwd)
        AddHandler pnlPwd.Click, Sub(s, ev) txtPwd.Focus()
        Me.Controls.Add(pnlPwd)

        btnLogin = CreateButton("登  录", New Point(40, 260), Color.FromArgb(24, 144, 255), Color.White)
        Me.Controls.Add(btnLogin)

        btnRegister = CreateButton("注  册", New Point(40, 310), Color.White, Color.FromArgb(24, 144, 255))
        Me.Controls.Add(btnRegister)

        Dim line As New Label With {
            .BorderStyle = BorderStyle.Fixed3D,
            .Size = New Size(280, 2),
            .Location = New Point(50, 380)
        }
        Me.Controls.Add(line)

        ' Focusing the user box raises its Enter handler, which clears the placeholder as soon as
        ' the form opens.
        txtUser.Focus()
    End Sub

    Private Function CreateRoundedPanel(loc As Point, sz As Size) As Panel
        Dim p As New Panel With {
            .Size = sz,
            .Location = loc,
            .BackColor = Color.White,
            .TabStop = False
        }
        ' Rounded corners come only from this Paint handler; the panel's own bounds stay
        ' rectangular.
        AddHandler p.Paint, AddressOf RoundedPanel_Paint
        Return p
    End Function

    Private Sub RoundedPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim p As Panel = DirectCast(sender, Panel)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using brush As New SolidBrush(p.BackColor)
            Using path As New GraphicsPath()
                ' Width and height are reduced by 1 so the 1-pixel outline drawn at the right and
                ' bottom edges stays inside the panel; a 300x42 panel gives a 299x41 rectangle.
                Dim rect As Rectangle = New Rectangle(0, 0, p.Width - 1, p.Height - 1)
                Dim radius As Integer = 10
                ' The four 90-degree arcs, each 20 pixels across, go clockwise from top-left
                ' (starting at 180 degrees) through top-right, bottom-right and bottom-left, and
                ' CloseFigure joins them with straight edges. For the 299-wide rectangle, the
                ' top-right arc starts at x = 279.
                path.AddArc(rect.X, rect.Y, radius * 2, radius * 2, 180, 90)
                path.AddArc(rect.X + rect.Width - radius * 2, rect.Y, radius * 2, radius * 2, 270, 90)
                path.AddArc(rect.X + rect.Width - radius * 2, rect.Y + rect.Height - radius * 2, radius * 2, radius * 2, 0, 90)
                path.AddArc(rect.X, rect.Y + rect.Height - radius * 2, radius * 2, radius * 2, 90, 90)
                path.CloseFigure()
                ' The path is filled with the panel's back colour and then outlined in light grey
                ' with the same path, so the fill and the border match exactly.
                g.FillPath(brush, path)
                Using pen As New Pen(Color.FromArgb(210, 210, 210), 1)
                    g.DrawPath(pen, path)
                End Using
            End Using
        End Using
    End Sub

    Private Sub SetWindowRegion()
        Dim radius As Integer = 12
        Using path As New GraphicsPath()
            path.AddArc(0, 0, radius * 2, radius * 2, 180, 90)
            path.AddArc(Me.Width - radius * 2, 0, radius * 2, radius * 2, 270, 90)
            path.AddArc(Me.Width - radius * 2, Me.Height - radius * 2, radius * 2, radius * 2, 0, 90)
            path.AddArc(0, Me.Height - radius * 2, radius * 2, radius * 2, 90, 90)
            path.CloseFigure()
            ' The region clips the window to a rounded rectangle with a 12-pixel radius; it is not
            ' recalculated, so if the form is resized later the clip keeps the old size.
            Me.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Placeholder state is tracked in Tag: "placeholder" means the grey hint is showing, and an
    ''' empty string means user text. GetRealText, btnRegister_Click and ResetPasswordPlaceholder
    ''' all rely on this same convention.
    ''' </summary>
    Private Function CreateInnerTextBox(placeholder As String, isPassword As Boolean) As TextBox
        Dim tb As New TextBox With {
            .BorderStyle = BorderStyle.None,
            .Font = New Font("微软雅黑", 11),
            .Size = New Size(260, 26),
            .Location = New Point(20, 8),
            .BackColor = Color.White,
            .ForeColor = Color.Gray,
            .Text = placeholder,
            .Tag = "placeholder"
        }
        If isPassword Then
            ' Password masking is turned on only when the hint is cleared, and turned off again
            ' when the hint is restored, so the hint text itself is shown unmasked.
            AddHandler tb.Enter, Sub()
                                     If tb.Tag.ToString() = "placeholder" Then
                                         tb.Text = ""
                                         tb.ForeColor = Color.Black
                                         tb.UseSystemPasswordChar = True
                                         tb.Tag = ""
                                     End If
                                 End Sub
            AddHandler tb.Leave, Sub()
                                     ' A field left empty or containing only whitespace goes back
                                     ' to showing the hint, so whitespace-only input is discarded
                                     ' when focus leaves the box.
                                     If String.IsNullOrWhiteSpace(tb.Text) Then
                                         tb.UseSystemPasswordChar = False
                                         tb.Text = placeholder
                                         tb.ForeColor = Color.Gray
                                         tb.Tag = "placeholder"
                                     End If
                                 End Sub
        Else
            AddHandler tb.Enter, Sub()
                                     If tb.Tag.ToString() = "placeholder" Then
                                         tb.Text = ""
                                         tb.ForeColor = Color.Black
                                         tb.Tag = ""
                                     End If
                                 End Sub
            AddHandler tb.Leave, Sub()
                                     If String.IsNullOrWhiteSpace(tb.Text) Then
                                         tb.Text = placeholder
                                         tb.ForeColor = Color.Gray
                                         tb.Tag = "placeholder"
                                     End If
                                 End Sub
        End If
        Return tb
    End Function

    Private Function CreateButton(text As String, loc As Point, backColor As Color, foreColor As Color) As Button
        Dim btn As New Button With {
            .Text = text,
            .FlatStyle = FlatStyle.Flat
        }
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = backColor
        btn.ForeColor = foreColor
        btn.Font = New Font("微软雅黑", 11, FontStyle.Bold)
        btn.Size = New Size(300, 42)
        btn.Location = loc
        btn.Cursor = Cursors.Hand
        Dim originalColor As Color = backColor
        ' White buttons get fixed pale-blue hover and press colours; other colours are lightened
        ' by 0.2 for hover and darkened by 0.1 for press using ControlPaint. Each button's lambdas
        ' capture their own three colours.
        Dim hoverColor As Color = If(backColor = Color.White, Color.FromArgb(240, 248, 255), ControlPaint.Light(backColor, 0.2F))
        Dim pressColor As Color = If(backColor = Color.White, Color.FromArgb(230, 240, 250), ControlPaint.Dark(backColor, 0.1F))
        AddHandler btn.MouseEnter, Sub(s, ev) btn.BackColor = hoverColor
        AddHandler btn.MouseLeave, Sub(s, ev) btn.BackColor = originalColor
        AddHandler btn.MouseDown, Sub(s, ev) btn.BackColor = pressColor
        ' Releasing the mouse restores the hover colour rather than the original colour, because
        ' the pointer is normally still over the button at that moment.
        AddHandler btn.MouseUp, Sub(s, ev) btn.BackColor = hoverColor
        Return btn
    End Function

    Private Sub Form2_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = MouseButtons.Left Then
            isDragging = True
            ' The press point is stored in client coordinates. These handlers fire only for
            ' presses on the form's own surface, not on its child controls.
            dragStart = e.Location
        End If
    End Sub

    Private Sub Form2_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        If isDragging Then
            ' The form moves by the pointer's offset from the press point. For example, pressing
            ' at (100, 20) and then moving to (110, 25) shifts the window by (10, 5), which keeps
            ' the grab point under the cursor.
            Me.Location = New Point(Me.Location.X + e.X - dragStart.X, Me.Location.Y + e.Y - dragStart.Y)
        End If
    End Sub

    Private Sub Form2_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        isDragging = False
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        ' The registration dialog is disposed when the block ends. The fields are pre-filled only
        ' when the dialog returns OK and also reports a non-empty user name.
        Using regForm As New Form3()
            If regForm.ShowDialog() = DialogResult.OK Then
                Dim regUserName As String = regForm.RegisteredUserName
                If Not String.IsNullOrEmpty(regUserName) Then
                    MessageBox.Show($"注册成功！欢迎 {regUserName}，请登录。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    txtUser.Text = regUserName
                    txtUser.ForeColor = Color.Black
                    ' Clearing Tag marks the filled-in name as real input, so GetRealText returns
                    ' it instead of treating it as a placeholder.
                    txtUser.Tag = ""
                    txtPwd.Clear()
                    txtPwd.UseSystemPasswordChar = False
                    txtPwd.Text = "请输入密码"
                    txtPwd.ForeColor = Color.Gray
                    txtPwd.Tag = "placeholder"
                    ' The password box is put back into the hint state by hand, matching its Leave
                    ' handler. The Focus call then raises Enter, which clears the hint and turns
                    ' on masking, ready for typing.
                    txtPwd.Focus()
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty string while the hint is showing, so the hint is never submitted as a
    ''' credential; otherwise it returns the text trimmed, which means leading and trailing spaces
    ''' are removed from a password before it is hashed.
    ''' </summary>
    Private Function GetRealText(txt As TextBox) As String
        If txt.Tag IsNot Nothing AndAlso txt.Tag.ToString() = "placeholder" Then
            Return ""
        End If
        Return txt.Text.Trim()
    End Function

    Private Sub ResetPasswordPlaceholder()
        ' Clearing the text first and then switching masking off before writing the hint avoids
        ' showing the hint as mask characters.
        txtPwd.Text = ""
        txtPwd.UseSystemPasswordChar = False
        txtPwd.Text = "请输入密码"
        txtPwd.ForeColor = Color.Gray
        txtPwd.Tag = "placeholder"
    End Sub

    Private Sub txtPwd_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPwd.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Pressing Enter in the password box goes through the same click path as the Login
            ' button, including its validation.
            btnLogin.PerformClick()
        End If
    End Sub

    Private Async Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        Dim userName As String = GetRealText(txtUser)
        Dim pwd As String = GetRealText(txtPwd)

        ' The checks run in order: the user name first, then the password. Each failure focuses
        ' the field concerned and stops before any database work.
        If String.IsNullOrEmpty(userName) Then
            MessageBox.Show("请输入用户名", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtUser.Focus()
            Return
        End If
        If String.IsNullOrEmpty(pwd) Then
            MessageBox.Show("请输入密码", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtPwd.Focus()
            Return
        End If

        Dim md5Pwd As String = GetMD5Hash(pwd)
        Dim isLoginSuccess As Boolean = False
        Dim loginError As Exception = Nothing

        ' The button is disabled while the query runs, so the user cannot start a second login
        ' while one is already in progress.
        btnLogin.Enabled = False
        btnLogin.Text = "登录中..."
        Try
            ' The database query runs on a thread-pool thread so the UI stays responsive.
            ' Exceptions are captured into loginError instead of being thrown, so they are
            ' reported on the UI thread after the Await.
            isLoginSuccess = Await Task.Run(Function()
                                                Try
                                                    Using conn As New MySqlConnection(connStr)
                                                        ' Both values are bound as parameters rather than
                                                        ' concatenated into the SQL text. A count greater
                                                        ' than zero means at least one row matches both the
                                                        ' name and the hashed password.
                                                        Dim sql As String = "SELECT COUNT(*) FROM yonghu WHERE name=@name AND password=@pwd"
                                                        Using cmd As New MySqlCommand(sql, conn)
                                                            cmd.Parameters.AddWithValue("@name", userName)
                                                            cmd.Parameters.AddWithValue("@pwd", md5Pwd)
                                                            conn.Open()
                                                            Return CInt(cmd.ExecuteScalar()) > 0
                                                        End Using
                                                    End Using
                                                Catch ex As Exception
                                                    loginError = ex
                                                    Return False
                                                End Try
                                            End Function)
        Finally
            ' Finally restores the button whether or not the awaited task completed normally.
            btnLogin.Enabled = True
            btnLogin.Text = "登  录"
        End Try

        If loginError IsNot Nothing Then
            MessageBox.Show("数据库操作异常：" & loginError.Message, "数据库错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If isLoginSuccess Then
            ' On success the main form opens with the user name and this form is only hidden, so
            ' it stays alive while the main form is shown.
            Dim mainForm As New Form1(userName)
            mainForm.Show()
            Me.Hide()
        Else
            MessageBox.Show("用户名或密码错误！", "登录失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPwd.Clear()
            ' The failed password is cleared and the hint restored; the following Focus call
            ' raises Enter, which clears the hint again for a fresh entry.
            ResetPasswordPlaceholder()
            txtPwd.Focus()
        End If
    End Sub
End Class
