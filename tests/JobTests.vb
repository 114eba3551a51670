'ジョブのテスト: Sub Main (Module1) から Form1 を通し、ライセンスサーバーの代替 (stubs/LicenceServer) に対して実行する
Public Class JobTests
    Implements IDisposable

    Private ReadOnly iniPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(CPLicence.Form1).Assembly.Location), "CPLicence.ini")
    Private ReadOnly received As New IO.StringWriter
    Private ReadOnly server As Net.Sockets.TcpListener
    Private ReadOnly port As Integer
    Private ReadOnly messages As New List(Of String)
    Private iniLines As List(Of String)
    Private windows As Integer

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        server = LicenceServer.LicenceServer.Start("http://localhost:" & port & "/BaseWeb/rs/", received)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    Private Sub WriteIni(ByVal ad As String, Optional ByVal omitKey As String = "")
        iniLines = New List(Of String) From {
            "[接続情報]", "ServerURL=http://localhost:" & port & "/BaseWeb/rs/auth", "AppID=APP", "DeviceKind=PC",
            "Authorization=Basic abc", "contentType=application/json", "AD=" & ad, "",
            "[前回情報]", "KeiyakuNo=12345", "UserName=taro", "Password=pw", "UserTalken=tok+1", "CorpID=C001", "contract_start=20260401"}
        iniLines.RemoveAll(Function(l) l.StartsWith(omitKey & "=") AndAlso omitKey <> "")
        IO.File.WriteAllLines(iniPath, iniLines)
    End Sub

    'Sub Main を実行する。タイマーが MsgBox を閉じて (キャプションと本文を記録)、ﾛｸﾞｲﾝ認証 の画面を一度 onForm に渡す
    Private Sub RunMain(Optional ByVal onForm As Action(Of CPLicence.Form1) = Nothing)
        Dim handled As New List(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf f Is CPLicence.Form1 AndAlso Not handled.Contains(f) Then
                        handled.Add(f)
                        windows += 1
                        f.BeginInvoke(Sub() onForm(DirectCast(f, CPLicence.Form1)))
                    ElseIf f.GetType().Name = "MessageBoxForm" AndAlso Not handled.Contains(f) Then
                        handled.Add(f)
                        messages.Add(f.Text & "|" & String.Join("|", f.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) x.GetValue(f))))
                        f.Close()
                    End If
                Next
            End Sub
        timer.Start()
        CPLicence.Module1.Main()
        timer.Stop()
        timer.Dispose()
    End Sub

    Private Function Requests() As String()
        Return received.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub Start_FillsTheLoginWindowFromTheIni_OrReportsAMissingKey()
        WriteIni("1")
        Dim shown As String = ""
        RunMain(Sub(f)
                    shown = f.Text1.Text & "/" & f.Text2.Text & "/" & f.Text3.Text
                    f.Close()
                End Sub)
        Assert.Equal("12345/taro/pw", shown)
        Assert.Empty(messages)

        WriteIni("1", "Password")
        RunMain()
        Assert.Equal(1, windows)
        Assert.Single(messages)
        Assert.StartsWith("ｴﾗｰ|", messages(0))
        Assert.Contains("前回情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='Password')", messages(0))
        Assert.Empty(Requests())
    End Sub

    <Fact>
    Public Sub Login_PostsTheHashedPasswordAndShowsTheRefusal_OrAsksForAnEmptyField()
        WriteIni("1")
        RunMain(Sub(f)
                    f.Command1.PerformClick()
                    f.Text3.Text = ""
                    f.Command1.PerformClick()
                    f.Close()
                End Sub)
        Dim post As String = Assert.Single(Requests())
        Assert.StartsWith("POST /BaseWeb/rs/auth ", post)
        Assert.Matches("^[0-9A-F]{12}$", CPLicence.Module1.PB_DeviceID)
        Assert.Contains(" x-client-login-id=12345 x-login-id=taro%28" & CPLicence.Module1.PB_DeviceID & "%29 x-user-pass=9c1cc870e3442c4b25791656eded5ef5b9f6555a x-application-id=APP x-device-kind=PC ", post)
        Assert.Contains(" x-access-type=3 ", post)
        Assert.EndsWith(" Authorization=Basic abc", post)
        Assert.Equal(2, messages.Count)
        Assert.Contains("ユーザー認証エラー", messages(0))
        Assert.Contains("契約開始：2026/04/01" & vbCrLf & "　契約終了：----/--/--", messages(0))
        Assert.StartsWith("確認|", messages(1))
        Assert.Contains("ﾊﾟｽﾜｰﾄﾞを入力してください", messages(1))
        Assert.Equal(iniLines.Concat({"RTN=NG"}), IO.File.ReadAllLines(iniPath))
    End Sub

    <Fact>
    Public Sub Cancel_RecordsNGAndCloses()
        WriteIni("1")
        RunMain(Sub(f) f.Command2.PerformClick())
        Assert.Equal(1, windows)
        Assert.Empty(Requests())
        Assert.Empty(messages)
        Assert.Equal(iniLines.Concat({"RTN=NG"}), IO.File.ReadAllLines(iniPath))
    End Sub

    <Fact>
    Public Sub Release_DeletesWithTheStoredValuesAndShowsTheRefusal()
        WriteIni("0")
        RunMain()
        Assert.Equal(0, windows)
        Dim delete As String = Assert.Single(Requests())
        Assert.StartsWith("DELETE /BaseWeb/rs/auth HTTP/1.1 x-client-login-id=C001 x-login-id=taro%28" & CPLicence.Module1.PB_DeviceID & "%29 x-user-pass=tok%2B1 ", delete)
        Assert.Contains(" x-access-type=2 ", delete)
        Assert.Contains("アプリケーション認証（ユーザー認証）エラー", Assert.Single(messages))
        Assert.Equal(iniLines, IO.File.ReadAllLines(iniPath))
    End Sub

    <Fact>
    Public Sub Renew_DeletesThenPostsTheStoredLoginWithoutAWindow_AndReportsTheRefusal()
        WriteIni("2")
        RunMain()
        Assert.Equal(0, windows)
        Assert.Contains("認証エラーが発生しました(", Assert.Single(messages))
        Assert.Contains("(401)", messages(0))
        Dim sent As String() = Requests()
        Assert.Equal(2, sent.Length)
        Assert.StartsWith("DELETE /BaseWeb/rs/auth HTTP/1.1 x-client-login-id=C001 ", sent(0))
        Assert.StartsWith("POST /BaseWeb/rs/auth HTTP/1.1 x-client-login-id=12345 x-login-id=taro%28" & CPLicence.Module1.PB_DeviceID & "%29 x-user-pass=9c1cc870e3442c4b25791656eded5ef5b9f6555a ", sent(1))
        Assert.Equal(iniLines.Concat({"RTN=NG"}), IO.File.ReadAllLines(iniPath))
    End Sub
End Class
