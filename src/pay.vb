Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Payment-approval dialog with two phases. A short countdown must finish first. Then one click
''' loads the amount and QR image, and a second click creates an order and polls its status. When
''' the server approves, a code derived from the disk serial is written to the current user's
''' registry.
''' </summary>
Public Class pay
    ''' <summary>
    ''' Falls back to the built-in endpoint only when the config key is missing entirely. Every
    ''' request appends "?action=..." to this base, so it must not already carry a query string.
    ''' </summary>
    Public Shared ReadOnly ApiBase As String = If(Configuration.ConfigurationManager.AppSettings("PayApiBase"), "https://pay.example/pay_api.php")
    Public Const RegSubKey As String = "SoftWare\ledsys"
    Public Const RegValueName As String = "HDSN_Player"
    ''' <summary>
    ''' Number of TimerWait ticks before either button is enabled.
    ''' </summary>
    Private Const WaitSeconds As Integer = 6

    ''' <summary>
    ''' Set by InitWorker_DoWork from create_order. While it is empty, TimerPoll_Tick does nothing.
    ''' </summary>
    Private _orderId As String = ""
    Private _clientId As String = ""
    ''' <summary>
    ''' Re-entrance flag for TimerPoll_Tick. It is cleared in that method's Finally block, so every
    ''' exit path resets it.
    ''' </summary>
    Private _polling As Boolean = False
    ''' <summary>
    ''' Consecutive poll failures. The warning appears from the third failure on, and any reply that
    ''' carries a status resets the count to zero.
    ''' </summary>
    Private _pollFailures As Integer = 0
    Private _remaining As Integer = WaitSeconds
    ''' <summary>
    ''' Becomes True only after a successful registry write. TimerWait_Tick checks it so the
    ''' button's close label is not overwritten.
    ''' </summary>
    Private _registryWritten As Boolean = False

    ''' <summary>init / load_qr 后台线程的统一结果载体。</summary>
    Private Class InitResult
        ''' <summary>
        ''' Set to False only by a caught exception in a worker, in which case ErrMsg holds the
        ''' message and the other fields are left unset.
        ''' </summary>
        Public Success As Boolean
        Public OrderId As String
        Public Amount As String
        Public Hint As String
        Public QrBytes As Byte()
        Public ErrMsg As String
        ''' <summary>
        ''' True when the server reports an earlier approval, either through check_registration or
        ''' an HTTP 409 from create_order. The order, amount and QR fields are then skipped.
        ''' </summary>
        Public AlreadyRegistered As Boolean
    End Class

    ''' <summary>共享 HttpClient。</summary>
    Private Shared _http As HttpClient = Nothing
    ''' <summary>
    ''' Creates the client lazily on first use and reuses it for every request, with a 10-second
    ''' timeout per call.
    ''' </summary>
    Private Shared Function SharedHttp() As HttpClient
        If _http Is Nothing Then
            _http = New HttpClient()
            _http.Timeout = TimeSpan.FromSeconds(10)
        End If
        Return _http
    End Function

    '==========================================================================
    ' 生命周期
    '==========================================================================
    Private Sub pay_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' 显示版本号
        Label3.Text = "版本 " & Application.ProductVersion

        ' 父窗口锁定，等用户做出选择后再解锁
        If Form1 IsNot Nothing Then Form1.Enabled = False

        ' Resets the countdown each time the form loads, shows only the intro labels and keeps
        ' both buttons disabled until TimerWait reaches zero.
        _remaining = WaitSeconds
        LabelCountdown.Visible = True
        Label1.Visible = True
        Label2.Visible = True
        Label3.Visible = True
        Label4.Visible = True
        PictureBox1.Visible = False
        LabelOrder.Visible = False
        LabelAmount.Visible = False
        LabelStatus.Visible = False
        LabelHint.Visible = False
        Button1.Enabled = False
        Button1.Text = "请稍候..."
        Button2.Enabled = False
        Button2.Text = "我要捐助"

        ' Nothing is fetched from the network here. Network calls start only from the Button2
        ' clicks.
        TimerWait.Start()
    End Sub

    ''' <summary>
    ''' Stops both timers so no tick runs against a closed form, then gives control back to the
    ''' parent window that pay_Load disabled.
    ''' </summary>
    Private Sub pay_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        TimerPoll.Stop()
        TimerWait.Stop()
        If Form1 IsNot Nothing AndAlso Not Form1.IsDisposed Then
            Form1.Enabled = True
            Form1.Activate()
            Form1.BringToFront()
        End If
    End Sub

    Private Sub pay_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Using borderPen As New Pen(Color.FromArgb(160, 160, 160), 2.0F)
            ' Inset by 1 pixel so the 2-pixel pen, which is centred on the rectangle edge, stays
            ' inside the client area.
            Dim rect As New Rectangle(1, 1, ClientSize.Width - 2, ClientSize.Height - 2)
            e.Graphics.DrawRectangle(borderPen, rect)
        End Using
    End Sub

    '==========================================================================
    ' 后台初始化：检查已注册 + 创建订单 + 拉设置 + 拉二维码
    '==========================================================================
    Private Sub InitWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        ' Runs on a BackgroundWorker thread, so it only builds an InitResult and never touches
        ' controls. Any exception that escapes a step becomes Success=False.
        Try
            _clientId = ComputeClientId()
            Dim machineInfo As String = GetMachineInfo()

            ' 1) 已注册检查
            Try
                ' Any failure in this check, whether network, parse or a non-boolean value, is
                ' swallowed so the flow continues to create_order.
                Dim checkJson = HttpGet(ApiBase & "?action=check_registration&client_id=" & Uri.EscapeDataString(_clientId))
                Dim checkObj = ParseJsonObject(checkJson)
                If checkObj IsNot Nothing AndAlso checkObj.ContainsKey("registered") Then
                    Dim reg As Boolean = False
                    Try
                        ' A "registered" value that CBool cannot convert leaves reg False rather
                        ' than aborting the check.
                        reg = CBool(checkObj("registered"))
                    Catch
                    End Try
                    If reg Then
                        e.Result = New InitResult With {
                            .Success = True,
                            .AlreadyRegistered = True,
                            .OrderId = If(checkObj.ContainsKey("order_id"), checkObj("order_id").ToString(), "")
                        }
                        Return
                    End If
                End If
            Catch
                ' 忽略网络错误，继续走 create_order
            End Try

            ' 2) 创建订单
            Dim url As String = ApiBase & "?action=create_order"
            ' Builds the JSON body by hand, for example
            ' {"client_id":"ab12cd","machine_info":"..."}. EscapeJson keeps quotes and backslashes
            ' from breaking the string literals.
            Dim body As String = "{" & Chr(34) & "client_id" & Chr(34) & ":" & Chr(34) & EscapeJson(_clientId) &
                                 Chr(34) & "," & Chr(34) & "machine_info" & Chr(34) & ":" & Chr(34) & EscapeJson(machineInfo) &
                                 Chr(34) & "}"
            ' Uses HttpPost rather than HttpGet because it returns the status code instead of
            ' throwing on a non-success status, which lets the 409 case below be detected.
            Dim resp = HttpPost(url, body)
            Dim json = resp.Body
            If resp.Status = 409 Then
                ' 服务端已经批准：视为已注册
                e.Result = New InitResult With {.Success = True, .AlreadyRegistered = True}
                Return
            End If
            Dim obj = ParseJsonObject(json)
            If obj Is Nothing Then Throw New Exception("create_order 返回为空")
            ' A reply without order_id is treated as a failure, and the raw reply text goes into
            ' the error message.
            If Not obj.ContainsKey("order_id") Then Throw New Exception("create_order 失败：" & json)
            _orderId = obj("order_id").ToString()

            ' 3) 拉设置
            Dim amount As String = "20.00"
            Dim hint As String = ""
            Dim sJson = HttpGet(ApiBase & "?action=get_settings")
            Dim sObj = ParseJsonObject(sJson)
            If sObj IsNot Nothing Then
                sObj.ContainsKey("data")
                ' Because ParseJsonObject flattens nested objects, "amount" and "hint" are found
                ' whether they sit at the top level or inside a nested object such as "data".
                For Each k In sObj.Keys
                    Select Case k.ToString()
                        Case "amount" : amount = sObj(k).ToString()
                        Case "hint" : hint = sObj(k).ToString()
                    End Select
                Next
            End If

            ' 4) 拉二维码
            Dim qrBytes = HttpGetBytes(ApiBase & "?action=get_qr&t=" & DateTime.Now.Ticks.ToString())

            e.Result = New InitResult With {
                .Success = True,
                .OrderId = _orderId,
                .Amount = amount,
                .Hint = hint,
                .QrBytes = qrBytes
            }
        Catch ex As Exception
            e.Result = New InitResult With {.Success = False, .ErrMsg = ex.Message}
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after InitWorker_DoWork. The result is Nothing only when e.Result is
    ''' not an InitResult, which happens for example when the worker raised an error itself.
    ''' </summary>
    Private Sub InitWorker_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim r = TryCast(e.Result, InitResult)
        If r Is Nothing OrElse Not r.Success Then
            LabelStatus.Visible = True
            LabelOrder.Visible = True
            LabelOrder.Text = "初始化失败"
            LabelStatus.Text = If(r?.ErrMsg, "未知错误")
            Button1.Enabled = True
            Button1.Text = "关闭"
            Button2.Visible = False
            Return
        End If

        ' 已注册：停掉倒计时，自动写注册表
        If r.AlreadyRegistered Then
            ' Already registered: the countdown is stopped and its labels hidden, because the
            ' dialog now only shows the outcome.
            TimerWait.Stop()
            LabelCountdown.Visible = False
            Label1.Visible = False
            Label2.Visible = False
            Label3.Visible = False
            Label4.Visible = False
            Try
                ApprovedAndWriteRegistry()
            Catch
            End Try
            LabelOrder.Visible = True
            LabelOrder.Text = "已注册"
            LabelStatus.Visible = True
            ' ApprovedAndWriteRegistry has normally just set a success or failure message. The
            ' default text is used only if that message is still empty.
            LabelStatus.Text = If(String.IsNullOrEmpty(LabelStatus.Text), "服务端已批准，自动写入注册表", LabelStatus.Text)
            LabelHint.Visible = True
            LabelHint.Text = "服务端已批准，自动写入注册表" & vbCrLf & "已注册成功"
            Button2.Visible = False
            Return
        End If

        ' 正常流程：填金额/hint，状态"等待审批"，开始轮询
        LabelOrder.Text = "订单号：" & r.OrderId
        ' Each value keeps the label's existing text when the server returned it empty.
        If Not String.IsNullOrEmpty(r.Amount) Then LabelAmount.Text = "捐助金额：¥ " & r.Amount
        If Not String.IsNullOrEmpty(r.Hint) Then LabelHint.Text = r.Hint
        LabelHint.Visible = True

        LabelStatus.Text = "等待审批..."
        LabelStatus.ForeColor = Color.FromArgb(220, 220, 220)

        If r.QrBytes IsNot Nothing AndAlso r.QrBytes.Length > 0 Then
            Try
                ' The decoded image is copied into a new Bitmap so the MemoryStream can be
                ' disposed. An Image built with FromStream needs its stream to stay open.
                Using ms As New MemoryStream(r.QrBytes)
                    Using img = Image.FromStream(ms)
                        PictureBox1.Image = New Bitmap(img)
                    End Using
                End Using
                PictureBox1.Visible = True
            Catch ex As Exception
                LabelStatus.Text = "二维码加载失败：" & ex.Message
            End Try
        Else
            LabelStatus.Text = "管理员尚未上传收款码"
        End If

        Button1.Text = "关闭"
        Button1.Enabled = True
        Button2.Visible = False

        ' Polling starts only after an order ID exists, because TimerPoll_Tick returns early while
        ' _orderId is empty.
        TimerPoll.Start()
    End Sub

    ''' <summary>
    ''' With WaitSeconds=6, ticks one through five show the values 5 down to 1. The sixth tick
    ''' brings _remaining to 0, stops the timer and enables both buttons.
    ''' </summary>
    Private Sub TimerWait_Tick(sender As Object, e As EventArgs) Handles TimerWait.Tick
        _remaining -= 1
        If _remaining > 0 Then
            Button1.Text = $"请稍候 ({_remaining}s)"
        Else
            TimerWait.Stop()
            Button1.Enabled = True
            Button2.Enabled = True
            If Not _registryWritten Then
                Button1.Text = "继续使用"
            End If
            Button2.Text = "我要捐助"
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and makes a blocking HTTP call. Any status value other than the four
    ''' handled below leaves the timer running, so the next tick asks again.
    ''' </summary>
    Private Sub TimerPoll_Tick(sender As Object, e As EventArgs) Handles TimerPoll.Tick
        If _polling OrElse String.IsNullOrEmpty(_orderId) Then Return
        _polling = True
        Try
            Dim json = HttpGet(ApiBase & "?action=check_status&order_id=" &
                               Uri.EscapeDataString(_orderId))
            Dim obj = ParseJsonObject(json)
            If obj Is Nothing OrElse Not obj.ContainsKey("status") Then
                _pollFailures += 1
                ' A missing status counts as a failure in the same way as a thrown exception, so
                ' three bad replies in a row show the retry message.
                If _pollFailures >= 3 Then LabelStatus.Text = "网络异常，正在重试..."
                Return
            End If
            _pollFailures = 0
            Select Case obj("status").ToString()
                Case "pending"
                    LabelStatus.Text = "等待审批...（" & DateTime.Now.ToString("HH:mm:ss") & "）"
                Case "approved"
                    ' The timer is stopped before the registry write so a later tick cannot repeat
                    ' the approval.
                    TimerPoll.Stop()
                    LabelStatus.Text = "已通过！正在注册..."
                    ApprovedAndWriteRegistry()
                Case "rejected"
                    TimerPoll.Stop()
                    ' A rejection without a reason shows only the base message and no trailing
                    ' colon.
                    Dim reason As String = If(obj.ContainsKey("reject_reason"), obj("reject_reason").ToString(), "")
                    LabelStatus.Text = "已被驳回" & If(reason <> "", "：" & reason, "")
                    LabelStatus.ForeColor = Color.FromArgb(255, 120, 120)
                    Button1.Enabled = True
                    Button1.Text = "关闭"
                    Button2.Visible = False
                Case "expired"
                    TimerPoll.Stop()
                    LabelStatus.Text = "订单已过期"
                    Button1.Enabled = True
                    Button1.Text = "关闭"
                    Button2.Visible = False
            End Select
        Catch ex As Exception
            _pollFailures += 1
            If _pollFailures >= 3 Then LabelStatus.Text = "网络异常，正在重试..."
        Finally
            _polling = False
        End Try
    End Sub

    '==========================================================================
    ' 按钮
    '==========================================================================
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        [Close]()
    End Sub

    Private _qrLoaded As Boolean = False

    ''' <summary>
    ''' Button2 is a two-step control driven by _qrLoaded. The first click loads the amount and QR
    ''' through LoadQrOnly_*. After a successful load, the next click creates the order through
    ''' InitWorker_*.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' 第二次点击：创建订单
        If _qrLoaded Then
            ' Disabling Button2 prevents a second worker from starting while this one runs.
            ' Button1 stays enabled so the user can still close the dialog.
            Button2.Enabled = False
            Button2.Text = "处理中..."
            Button1.Enabled = True
            Button1.Text = "请稍候..."

            LabelOrder.Visible = True
            LabelOrder.Text = "订单号：生成中..."
            LabelStatus.Text = "正在生成订单..."
            LabelStatus.ForeColor = Color.FromArgb(220, 220, 220)

            ' A new worker is created on each click. Its completed handler runs on the UI thread
            ' that started it.
            Dim initRunner = New BackgroundWorker()
            AddHandler initRunner.DoWork, AddressOf InitWorker_DoWork
            AddHandler initRunner.RunWorkerCompleted, AddressOf InitWorker_Completed
            initRunner.RunWorkerAsync()
            Return
        End If

        ' 第一次点击：异步加载二维码
        Button2.Enabled = False
        Button2.Text = "加载中..."

        LabelCountdown.Visible = False
        Label1.Visible = False
        Label2.Visible = False
        Label3.Visible = False
        Label4.Visible = False
        PictureBox1.Visible = True
        LabelAmount.Visible = True
        LabelStatus.Visible = True
        ' The hint stays hidden in this phase. InitWorker_Completed shows it after the order is
        ' created.
        LabelHint.Visible = False
        LabelAmount.Text = ""
        LabelStatus.Text = "正在加载二维码..."
        Button1.Enabled = True
        Button1.Text = "关闭"

        Dim qrRunner = New BackgroundWorker()
        AddHandler qrRunner.DoWork, AddressOf LoadQrOnly_DoWork
        AddHandler qrRunner.RunWorkerCompleted, AddressOf LoadQrOnly_Completed
        qrRunner.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Fetches only the settings and QR without creating an order. The settings loop is the same as
    ''' in InitWorker_DoWork, and any exception becomes Success=False.
    ''' </summary>
    Private Sub LoadQrOnly_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            Dim sJson = HttpGet(ApiBase & "?action=get_settings")
            Dim sObj = ParseJsonObject(sJson)
            Dim amount = "20.00"
            Dim hint = ""
            If sObj IsNot Nothing Then
                For Each k In sObj.Keys
                    Select Case k.ToString()
                        Case "amount" : amount = sObj(k).ToString()
                        Case "hint" : hint = sObj(k).ToString()
                    End Select
                Next
            End If
            Dim qrBytes = HttpGetBytes(ApiBase & "?action=get_qr&t=" & DateTime.Now.Ticks.ToString())
            e.Result = New InitResult With {
                .Success = True,
                .Amount = amount,
                .Hint = hint,
                .QrBytes = qrBytes
            }
        Catch ex As Exception
            e.Result = New InitResult With {.Success = False, .ErrMsg = ex.Message}
        End Try
    End Sub

    ''' <summary>
    ''' Sets _qrLoaded to True only after the QR bytes decode into an image. On every failure path
    ''' it resets the flag and restores Button2, so the next click retries the load instead of
    ''' creating an order.
    ''' </summary>
    Private Sub LoadQrOnly_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim r = TryCast(e.Result, InitResult)
        If r Is Nothing OrElse Not r.Success Then
            LabelStatus.Text = "二维码加载失败：" & If(r?.ErrMsg, "未知错误")
            LabelStatus.ForeColor = Color.FromArgb(255, 120, 120)
            Button2.Enabled = True
            Button2.Text = "我要捐助"
            _qrLoaded = False
            Return
        End If

        ' Amount here always has a value because LoadQrOnly_DoWork falls back to 20.00.
        LabelAmount.Text = "捐助金额：¥ " & r.Amount

        If r.QrBytes IsNot Nothing AndAlso r.QrBytes.Length > 0 Then
            Try
                Using ms As New MemoryStream(r.QrBytes)
                    Using img = Image.FromStream(ms)
                        PictureBox1.Image = New Bitmap(img)
                    End Using
                End Using
            Catch ex As Exception
                LabelStatus.Text = "二维码解析失败：" & ex.Message
                LabelStatus.ForeColor = Color.FromArgb(255, 120, 120)
                Button2.Enabled = True
                Button2.Text = "我要捐助"
                _qrLoaded = False
                Return
            End Try
            LabelStatus.Text = "扫码完成捐助后，点击下方按钮进行后台审批"
            LabelStatus.ForeColor = Color.FromArgb(220, 220, 220)
            _qrLoaded = True
            Button2.Enabled = True
            Button2.BackColor = Color.FromArgb(164, 0, 0)
            Button2.Text = "我已付款，进行审批"
            Button1.Text = "不捐助了"
        Else
            LabelStatus.Text = "管理员尚未上传收款码"
            LabelStatus.ForeColor = Color.FromArgb(255, 120, 120)
            Button2.Enabled = True
            Button2.Text = "我要捐助"
            _qrLoaded = False
        End If
    End Sub

    '==========================================================================
    ' 注册表写入
    '==========================================================================
    Public Shared Function TryWriteRegistration() As Boolean
        ' Returns False instead of throwing, including when ComputeRegCode cannot read a disk
        ' serial. The value goes under HKEY_CURRENT_USER, so writing it needs no elevation.
        Try
            Dim regCode = ComputeRegCode()
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegSubKey)
                key.SetValue(RegValueName, regCode)
            End Using
            TryWriteRegistration = True
        Catch
            TryWriteRegistration = False
        End Try
    End Function

    ''' <summary>
    ''' Shared by the already-registered path and the poll approval path. Both outcomes leave
    ''' Button1 as an enabled close button and hide Button2.
    ''' </summary>
    Private Sub ApprovedAndWriteRegistry()
        If TryWriteRegistration() Then
            _registryWritten = True
            LabelStatus.Text = "审批已通过，注册成功！"
            LabelStatus.ForeColor = Color.FromArgb(120, 220, 120)
            Button1.Enabled = True
            Button1.Text = "关闭"
        Else
            LabelStatus.Text = "写注册表失败"
            LabelStatus.ForeColor = Color.FromArgb(255, 120, 120)
            Button1.Enabled = True
            Button1.Text = "关闭"
        End If
        Button2.Visible = False
    End Sub

    '==========================================================================
    ' 静态工具
    '==========================================================================
    Public Shared Function ComputeRegCode() As String
        ' Derives a 6-character code from the disk serial. The steps are: MD5 as 32 hex
        ' characters, reverse, keep the first 6, encode those with Encoding.Default, Base64 them
        ' (6 bytes give 8 characters without padding), reverse, MD5 again, keep the first 6 hex
        ' characters, then reverse.
        Dim hardDeskSN = GetDiskSerial0()
        If String.IsNullOrEmpty(hardDeskSN) Then Throw New Exception("无法获取硬盘序列号")
        Dim res1 = StrReverse(GetMd5Hash(hardDeskSN))
        res1 = Mid(res1, 1, 6)
        Dim str = StrReverse(Convert.ToBase64String(Encoding.Default.GetBytes(res1)))
        Dim re = GetMd5Hash(str)
        Dim res = StrReverse(Mid(re, 1, 6))
        Return res
    End Function

    ''' <summary>
    ''' When no disk serial is available the ID becomes "FALLBACK-" plus the machine name. In that
    ''' case the client ID and the registry code can no longer match, because TryWriteRegistration
    ''' would then return False.
    ''' </summary>
    Public Shared Function ComputeClientId() As String
        Try
            Return ComputeRegCode()
        Catch
            Return "FALLBACK-" & Environment.MachineName
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-empty SerialNumber whose Tag contains the DeviceID of drive index 0.
    ''' It returns an empty string when the drive or a serial is missing, or when any WMI call
    ''' throws.
    ''' </summary>
    Public Shared Function GetDiskSerial0() As String
        Try
            ' 1. 定位第 0 块物理硬盘 → 拿到 DeviceID（例：\\.\PHYSICALDRIVE0）
            Dim q1 As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive WHERE Index = 0")
            Dim drive As ManagementObject = q1.Get.Cast(Of ManagementObject)().FirstOrDefault()
            If drive Is Nothing Then Return ""

            Dim deviceId As String = drive("DeviceID").ToString.Trim()

            ' 2. 在 Win32_PhysicalMedia 中找到 Tag 包含 DeviceID 的媒体
            Dim q2 As New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
            For Each m As ManagementObject In q2.Get
                If m("Tag").ToString.Trim().Contains(deviceId) Then
                    Dim sn As String = m("SerialNumber").ToString.Trim()
                    If Not String.IsNullOrEmpty(sn) Then
                        Return sn
                    End If
                End If
            Next

            Return ""
        Catch
            ' 如果 WMI 调用失败或没有权限，则返回空串
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 生成当前机器基础信息描述，用于创建订单时发送给后端
    ''' </summary>
    Public Shared Function GetMachineInfo() As String
        ' Uses only the first row of Win32_OperatingSystem. If WMI throws, only the machine name
        ' is sent.
        Try
            ' 获取操作系统版本
            Dim osVersion As String = ""
            Dim q As New ManagementObjectSearcher("SELECT Caption, Version FROM Win32_OperatingSystem")
            For Each obj As ManagementObject In q.Get
                osVersion = obj("Caption").ToString.Trim & " " & obj("Version").ToString.Trim
                Exit For
            Next

            Return $"机器名={Environment.MachineName};用户={Environment.UserName};系统={osVersion}"
        Catch
            Return Environment.MachineName
        End Try
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input and returns the 16-byte digest as 32 lowercase hex
    ''' characters.
    ''' </summary>
    Public Shared Function GetMd5Hash(ByVal input As String) As String
        Using md5Hash As MD5 = MD5.Create()
            Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
            Dim sb As New StringBuilder()
            For i As Integer = 0 To data.Length - 1
                sb.Append(data(i).ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    '==========================================================================
    ' 轻量级 HTTP 共享方法
    '==========================================================================
    Public Shared Function HttpGet(url As String) As String
        ' Blocks the calling thread until the response arrives. GetStringAsync throws on a
        ' non-success status or timeout, so callers see errors as exceptions.
        Return SharedHttp().GetStringAsync(url).GetAwaiter().GetResult()
    End Function

    Public Shared Function HttpGetBytes(url As String) As Byte()
        Return SharedHttp().GetByteArrayAsync(url).GetAwaiter().GetResult()
    End Function

    ''' <summary>返回体 + HTTP 状态码</summary>
    Public Structure HttpResp
        ''' <summary>
        ''' Status holds the numeric HTTP code, for example 409.
        ''' </summary>
        Public Status As Integer
        Public Body As String
    End Structure

    ''' <summary>
    ''' Unlike HttpGet, this does not throw on a non-success status. The body is read and returned
    ''' together with the code for the caller to inspect.
    ''' </summary>
    Public Shared Function HttpPost(url As String, json As String) As HttpResp
        Using content As New StringContent(json, Encoding.UTF8, "application/json")
            Dim resp = SharedHttp().PostAsync(url, content).GetAwaiter().GetResult()
            Dim body = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Return New HttpResp With {.Status = CInt(resp.StatusCode), .Body = body}
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing for blank input or invalid JSON, and an empty dictionary when the JSON is
    ''' not an object. Keys ignore case. One level of nesting is flattened, so
    ''' {"data":{"amount":"30.00"}} yields result("amount")="30.00", and a nested key overwrites a
    ''' top-level key of the same name.
    ''' </summary>
    Public Shared Function ParseJsonObject(json As String) As Dictionary(Of String, Object)
        ' 需要引用 System.Web.Extensions.dll
        Dim result As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Try
            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim obj As Object = ser.Deserialize(Of Object)(json)
            If TypeOf obj Is Dictionary(Of String, Object) Then
                Dim dict2 = CType(obj, Dictionary(Of String, Object))
                ' 同时展平二层对象，方便访问 get_settings 的返回
                For Each k In dict2.Keys
                    If TypeOf dict2(k) Is Dictionary(Of String, Object) Then
                        For Each kk In CType(dict2(k), Dictionary(Of String, Object)).Keys
                            result(kk) = CType(dict2(k), Dictionary(Of String, Object))(kk)
                        Next
                    Else
                        result(k) = dict2(k)
                    End If
                Next
            End If
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Backslashes are escaped first so the backslashes added for quotes are not doubled. CR, LF
    ''' and tab become spaces rather than escape sequences, and Nothing becomes an empty string.
    ''' </summary>
    Public Shared Function EscapeJson(s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)).Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
    End Function

End Class
