' The licence calls against the licence-server stand-in in stubs/, which always refuses. Each
' refusal shows a modal MsgBox: a timer that ticks inside the box's own message loop reads it and
' closes it.
Public Class LicenceServerFixture
    Implements IDisposable
    ''' <summary>
    ''' The port is chosen once per fixture. The server is started on it and web_url is pointed at
    ''' it. The connect test puts web_url back on it afterwards.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly server As Process

    Public Sub New()
        ' Runs LicenseServer.exe from the test output directory under mono, with loopback and Port
        ' as its address and port arguments. The path is quoted in case it has spaces.
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe") & """ 127.0.0.1 " & Port)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        server = Process.Start(start)
        ' Blocking on the first output line makes the constructor wait until the listener has
        ' started, so no test posts before the server accepts connections.
        server.StandardOutput.ReadLine()   ' "listening on …", once the listener has started
        PointWebUrlAt(Port)
    End Sub

    ' Inside the test runner's AppDomain Mono's settings provider reads no caller's .config, so
    ' web_url is set here to what a caller's .config would give it.
    Public Shared Sub PointWebUrlAt(ByVal toPort As Integer)
        ' Reaches the shared Default settings object by reflection through the LicenseService
        ' assembly. The indexer changes web_url for every later call in this AppDomain.
        Dim settings As Configuration.ApplicationSettingsBase = GetType(LicenseService).Assembly.GetType("WelvoNo.My.MySettings").GetProperty("Default").GetValue(Nothing)
        ' The server listens at prefix "/", so it also accepts this /auth path.
        settings("web_url") = "http://127.0.0.1:" & toPort & "/auth"
    End Sub

    ' A loopback port that nothing listens at.
    Public Shared Function FreePort() As Integer
        ' Binding port 0 lets the system pick a port that is unused at that moment. After Stop
        ' nothing listens there.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        FreePort = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loops forever, so it has to be killed.
        server.Kill()
        server.Dispose()
    End Sub
End Class

Public Class LicenceCallTests
    Implements IClassFixture(Of LicenceServerFixture)

    Private ReadOnly server As LicenceServerFixture
    Private ReadOnly licence As IWelvoNo = New LicenseService()
    ''' <summary>
    ''' The Tick handler fills these from the box it closes. They stay Nothing if no box appeared.
    ''' </summary>
    Private caption, message As String
    Private splashWithBox As Boolean

    Public Sub New(ByVal server As LicenceServerFixture)
        Me.server = server
    End Sub

    ''' <summary>
    ''' A WinForms timer ticks only while a message loop runs, here the modal MsgBox's loop, so the
    ''' handler sees the open box. The call's result is returned, and the timer is disposed even if
    ''' the call throws.
    ''' </summary>
    Private Function CloseBoxDuring(Of T)(ByVal licenceCall As Func(Of T)) As T
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    If form.GetType().Name = "MessageBoxForm" Then
                        ' Stopping first means only one box is read and closed per call.
                        timer.Stop()
                        caption = form.Text
                        message = form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
                        ' Records whether SplashScreen1 is still open while the box shows.
                        splashWithBox = Application.OpenForms.OfType(Of SplashScreen1)().Any()
                        form.Close()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        Try
            Return licenceCall()
        Finally
            timer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub LoginIsRefusedWithTheServersMessage()
        ' The message echoes the form the server received. This shows the mode sent is "login" and
        ' that the name survived the Shift_JIS round trip.
        Assert.Equal(-1, CloseBoxDuring(Function() licence.login(12, "APP", "SER", "uid", "pw", "山田", 0)))
        Assert.Equal("ライセンス認証(login)エラー", caption)
        Assert.Contains("prog_no=login, name=山田", message)
        Assert.False(splashWithBox)
    End Sub

    <Fact>
    Public Sub LoginWithMsgFlag1ShowsTheSplashWhileItWaits()
        Assert.Equal(-1, CloseBoxDuring(Function() licence.login(12, "APP", "SER", "uid", "pw", "山田", 1)))
        Assert.True(splashWithBox)
        ' Once login returns, the splash must be closed.
        Assert.Empty(Application.OpenForms.OfType(Of SplashScreen1)())
    End Sub

    <Fact>
    Public Sub LogoutIsRefused()
        Assert.Equal(-1, CloseBoxDuring(Function() licence.logout(12, "APP", "SER", "uid", "pw", "山田")))
        Assert.Equal("ライセンス認証(logout)エラー", caption)
        Assert.Contains("prog_no=logout", message)
    End Sub

    <Fact>
    Public Sub LCheckIsRefused()
        Assert.Equal(-1, CloseBoxDuring(Function() licence.LCheck(12, "APP", "SER", "uid", "pw", "山田")))
        Assert.Equal("ライセンス認証エラー", caption)
        Assert.Contains("prog_no=check", message)
    End Sub

    <Fact>
    Public Sub GetLicenseDatesIsRefusedAndFillsNoDate()
        Dim lim_date As String = Nothing, now_date As String = Nothing, ModeFlag As Integer = -1
        ' The lambda passes the captured locals ByRef. Null lim_date and ModeFlag still at -1 show
        ' that a refusal writes no outputs.
        Assert.False(CloseBoxDuring(Function() licence.GetLicenseDates(12, "APP", "SER", "uid", "pw", "山田", lim_date, now_date, ModeFlag)))
        Assert.Equal("日付取得エラー", caption)
        Assert.Contains("prog_no=date", message)
        Assert.Null(lim_date)
        Assert.Equal(-1, ModeFlag)
    End Sub

    <Fact>
    Public Sub CallWithNothingListeningAtWebUrlEndsInTheConnectMessage()
        ' A fresh port with no listener makes the post fail to connect. Finally restores the
        ' fixture's port, because the settings are shared by later tests.
        LicenceServerFixture.PointWebUrlAt(LicenceServerFixture.FreePort())
        Try
            Assert.Equal(-1, CloseBoxDuring(Function() licence.LCheck(12, "APP", "SER", "uid", "pw", "山田")))
            Assert.Equal("ライセンスサーバーに接続できませんでした.", message)
        Finally
            LicenceServerFixture.PointWebUrlAt(server.Port)
        End Try
    End Sub
End Class
