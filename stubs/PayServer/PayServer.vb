' Stand-in for the donation/registration server (a billing service): answers the pay_api actions
' that pay.vb and Form1 call, on http://127.0.0.1:PORT/pay_api.php. It never registers a machine:
' check_registration is always false and every order stays "pending". The QR code is a picture it
' draws itself from the order data, not a payment code.
' Usage: mono PayServer.exe [port]   (default 8765)
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public Class PayServer
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _orders As New ConcurrentDictionary(Of String, String)
    Private _orderCount As Integer = 0

    Public Shared Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8765)
        Dim server As New PayServer(port)
        Console.WriteLine("pay stand-in listening on " & server.BaseAddress)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public ReadOnly Property BaseAddress As String

    Public Sub New(port As Integer)
        BaseAddress = $"http://127.0.0.1:{port}/pay_api.php"
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch
                Return
            End Try
            Try
                Answer(ctx)
            Catch ex As Exception
                Reply(ctx, 500, "{""error"":""" & ex.Message.Replace("""", "'") & """}")
            End Try
        End While
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Dim q = ctx.Request.QueryString
        Select Case q("action")
            Case "check_registration"
                Reply(ctx, 200, "{""registered"":false}")
            Case "create_order"
                Dim body As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                Dim req = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(body)
                If req Is Nothing OrElse Not req.ContainsKey("client_id") Then
                    Reply(ctx, 400, "{""error"":""client_id required""}")
                    Return
                End If
                Dim id = DateTime.Now.ToString("yyyyMMddHHmmss") & Interlocked.Increment(_orderCount).ToString("000")
                _orders(id) = CStr(req("client_id"))
                Reply(ctx, 200, "{""order_id"":""" & id & """}")
            Case "get_settings"
                Reply(ctx, 200, "{""data"":{""amount"":""20.00"",""hint"":""测试环境：不会收款，订单保持待审批""}}")
            Case "get_qr"
                Dim png = DrawCode(q("t"))
                ctx.Response.ContentType = "image/png"
                ctx.Response.OutputStream.Write(png, 0, png.Length)
                ctx.Response.Close()
            Case "check_status"
                If _orders.ContainsKey(If(q("order_id"), "")) Then
                    Reply(ctx, 200, "{""status"":""pending""}")
                Else
                    Reply(ctx, 404, "{""error"":""order not found""}")
                End If
            Case Else
                Reply(ctx, 400, "{""error"":""unknown action""}")
        End Select
    End Sub

    ''' <summary>A 25x25 module pattern with finder squares, its cells taken from a hash of the seed.</summary>
    Private Shared Function DrawCode(seed As String) As Byte()
        Dim bits = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(If(seed, "")))
        Const N As Integer = 25, S As Integer = 8
        Using bmp As New Bitmap(N * S + 2 * S, N * S + 2 * S), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For y = 0 To N - 1
                For x = 0 To N - 1
                    Dim finder = (x < 7 OrElse x >= N - 7) AndAlso y < 7 OrElse x < 7 AndAlso y >= N - 7
                    Dim dark As Boolean
                    If finder Then
                        Dim fx = If(x >= N - 7, x - (N - 7), x), fy = If(y >= N - 7, y - (N - 7), y)
                        dark = fx = 0 OrElse fy = 0 OrElse fx = 6 OrElse fy = 6 OrElse (fx >= 2 AndAlso fx <= 4 AndAlso fy >= 2 AndAlso fy <= 4)
                    Else
                        Dim k = y * N + x
                        dark = ((bits(k \ 8 Mod bits.Length) >> (k Mod 8)) And 1) = 1
                    End If
                    If dark Then g.FillRectangle(Brushes.Black, S + x * S, S + y * S, S, S)
                Next
            Next
            Using ms As New MemoryStream()
                bmp.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, json As String)
        Dim data = Encoding.UTF8.GetBytes(json)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub
End Class
