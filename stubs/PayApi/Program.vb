' Stand-in for the outside pay API (a billing service that can't be had here), on 127.0.0.1 only.
' Serves what the program calls: the create-order address that PayApiUrl names, the QR image at url_qrcode
' and the order query at query_url. Every order stays unpaid ("WP"); only a test's own call to
' /test/set_status (which the program never calls) marks an order paid ("OD") or cancelled ("CD").
' Usage: mono PayApi.exe [port]   (port 18080 when none is given, as App.config's PayApiUrl expects)
Module Program
    Private ReadOnly orders As New Dictionary(Of String, JObject)

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "18080")
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"pay API stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Reply(ctx, 500, New JObject From {{"code", 500}, {"msg", ex.Message}})
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim baseUrl As String = $"http://{req.Url.Authority}"
        Select Case req.Url.AbsolutePath
            Case "/create_order.php"
                Dim body As JObject
                Using reader As New IO.StreamReader(req.InputStream, Text.Encoding.UTF8)
                    body = JObject.Parse(reader.ReadToEnd())
                End Using
                Dim tradeOrderId As String = CStr(body("trade_order_id"))
                If String.IsNullOrWhiteSpace(CStr(body("username"))) OrElse String.IsNullOrWhiteSpace(tradeOrderId) Then
                    Reply(ctx, 200, New JObject From {{"code", 1}, {"msg", "缺少用户名或订单号"}})
                    Return
                End If
                Dim openOrderId As String = Guid.NewGuid().ToString("N")
                orders(tradeOrderId) = New JObject From {{"open_order_id", openOrderId}, {"status", "WP"}}
                Console.WriteLine($"order created: trade_order_id={tradeOrderId} (unpaid)")
                Reply(ctx, 200, New JObject From {{"code", 0}, {"msg", "success"}, {"data", New JObject From {
                    {"url_qrcode", $"{baseUrl}/qrcode.png?open_order_id={openOrderId}"},
                    {"query_url", $"{baseUrl}/query_order.php"},
                    {"open_order_id", openOrderId}}}})
            Case "/query_order.php"
                Dim order As JObject = FindOrder(req)
                If order Is Nothing OrElse CStr(order("open_order_id")) <> req.QueryString("open_order_id") Then
                    Reply(ctx, 200, New JObject From {{"code", 1}, {"msg", "订单不存在"}})
                Else
                    Reply(ctx, 200, New JObject From {{"code", 0}, {"data", New JObject From {{"status", order("status")}}}})
                End If
            Case "/qrcode.png"
                ' The image holds three nested corner squares and nothing else, so it encodes no
                ' data the way a real QR code would, and the open_order_id in the address is
                ' ignored.
                Using bmp As New Bitmap(210, 210), g As Graphics = Graphics.FromImage(bmp), png As New IO.MemoryStream()
                    g.Clear(Color.White)
                    For Each corner As Point In {New Point(10, 10), New Point(130, 10), New Point(10, 130)}
                        g.FillRectangle(Brushes.Black, corner.X, corner.Y, 70, 70)
                        g.FillRectangle(Brushes.White, corner.X + 10, corner.Y + 10, 50, 50)
                        g.FillRectangle(Brushes.Black, corner.X + 20, corner.Y + 20, 30, 30)
                    Next
                    bmp.Save(png, Imaging.ImageFormat.Png)
                    ctx.Response.ContentType = "image/png"
                    ctx.Response.OutputStream.Write(png.ToArray(), 0, CInt(png.Length))
                    ctx.Response.Close()
                End Using
            Case "/test/set_status"
                Dim order As JObject = FindOrder(req)
                If order Is Nothing Then
                    Reply(ctx, 404, New JObject From {{"code", 1}, {"msg", "订单不存在"}})
                Else
                    order("status") = req.QueryString("status")
                    Reply(ctx, 200, New JObject From {{"code", 0}})
                End If
            Case Else
                Reply(ctx, 404, New JObject From {{"code", 404}, {"msg", "not found"}})
        End Select
    End Sub

    Private Function FindOrder(req As HttpListenerRequest) As JObject
        Dim order As JObject = Nothing
        orders.TryGetValue(If(req.QueryString("trade_order_id"), ""), order)
        Return order
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As JObject)
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body.ToString(Newtonsoft.Json.Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
