Imports System.Net

Public Class Form1
    ''' <summary>
    ''' Set to 1 by Run_Enabled(1) while a request is running and back to 0 by Run_Enabled(0) and by
    ''' Form1_Load, so it is 1 only while the controls are locked.
    ''' </summary>
    Private PB_FrmCloseFlg As Byte

    ''' <summary>
    ''' Fills the four text boxes from the shared PB_ globals, so the form shows whatever the last
    ''' login, or the values loaded before it, left there.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PB_FrmCloseFlg = 0
        Text1.Text = PB_client_login_id
        Text2.Text = PB_UserName
        Text3.Text = PB_Password
        ' Text4 gets the stored access token only when PB_AD is not 1; otherwise it keeps its
        ' designer value.
        If PB_AD <> 1 Then
            Text4.Text = PB_access_token
        End If
    End Sub

    ''' <summary>
    ''' Calls WriteIniFile with 1 and then closes without sending any request, so the text box
    ''' contents are not copied back into the PB_ globals here.
    ''' </summary>
    Private Sub Command2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Command2.Click
        WriteIniFile(1)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends a DELETE that uses the stored token rather than the typed password, and clears Text4
    ''' when the server's result_status is "0". The same decision table runs for a normal response
    ''' and for an HTTP error response caught as a WebException.
    ''' </summary>
    Sub Command3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Command3.Click
        ' Locks the inputs before the blocking request. Run_Enabled(0) is called both at the end
        ' and before a rethrow, so every WebException path leaves the form usable again.
        Call Run_Enabled(1)

        '【認証削除】
        Try
            '■ リクエスト作成
            'サーバ証明書の検証方法を設定する
            ServicePointManager.ServerCertificateValidationCallback =
                New System.Net.Security.RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
            'HttpWebRequest を作成
            Dim request As HttpWebRequest = Nothing
            ' Login, logout and re-login all target the same PB_ServerURL; the HTTP method and the
            ' x-access-type header are what tell them apart.
            request = DirectCast(WebRequest.Create(PB_ServerURL), HttpWebRequest)
            'HttpWebRequest.Proxy を取得
            request.Proxy = WebRequest.GetSystemWebProxy

            'メソッド
            request.Method = "DELETE"
            'プロトコルバージョン
            request.ProtocolVersion = HttpVersion.Version11
            'コンテンツタイプ
            request.ContentType = "application/json"
            'タイムアウト値
            request.Timeout = 30000
            'HTTPヘッダー追加
            request.Headers.Add("x-client-login-id", PB_CorpID)
            ' The login id sent is the user name with the device id in parentheses, for example
            ' "user" and "D1" give "user(D1)", and is escaped so the header holds only URL-safe
            ' characters.
            request.Headers.Add("x-login-id", Uri.EscapeDataString(PB_UserName & "(" & PB_DeviceID & ")"))
            ' Here the password header carries the escaped access token from the last login. The
            ' login POST instead sends the SHA_1 result of the contract number and password.
            request.Headers.Add("x-user-pass", Uri.EscapeDataString(PB_access_token))
            request.Headers.Add("x-application-id", PB_AppID)
            ' PB_AppID and PB_DeviceKind are sent unescaped, so they must already be valid header
            ' text.
            request.Headers.Add("x-device-kind", PB_DeviceKind)
            ' The device id is escaped in this DELETE but sent as-is in the login POST, so both
            ' paths match only when the id needs no escaping.
            request.Headers.Add("x-device-id", Uri.EscapeDataString(PB_DeviceID))
            ' Access type "2" goes with the DELETE requests in this form, and "3" goes with the
            ' login POSTs.
            request.Headers.Add("x-access-type", "2")
            ' The request time is 14 digits of local time plus a literal "000", which gives 17
            ' characters with the milliseconds always zero.
            request.Headers.Add("x-request-time", Format(Now, "yyyyMMddHHmmss") & "000")
            request.Headers.Add("Authorization", PB_Authorization)

            '■ 受信
            'HttpWebResponse を取得
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            ' 受信したステータスコード
            Dim statuscode As Integer = CType(response.StatusCode, Integer)
            '受信したレスポンスデータを読み込む為のStreamを取得
            Dim responseStream As IO.Stream = response.GetResponseStream()
            '受信したレスポンスデータを読み込むためのStreamReaderを作成
            Dim sr As New IO.StreamReader(responseStream)
            'レスポンスデータをすべて読み込む
            Dim value As String = sr.ReadToEnd()
            'リソースを開放する
            sr.Close()

            'リクエストを閉じる
            response.Close()
            '値の取得
            PB_result_status = RpStrGet(value, "result_status")
            ' PB_result_status and PB_code are shared globals that each request overwrites. A
            ' missing key gives whatever RpStrGet returns for it.
            PB_code = RpStrGet(value, "code")
            '認証結果のチェック＆初期化
            Select Case statuscode
                ' A 200 with result "0" clears the token box without a message. Every other result
                ' value shows its category with the HTTP status, result status and error code.
                Case 200
                    Select Case PB_result_status
                        Case "0"
                            Text4.Text = ""
                        Case "1"
                            MsgBox("軽度エラー（入力チェック、件数オーバー）が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "2"
                            MsgBox("重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "3"
                            MsgBox("システム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "4"
                            MsgBox("認証エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case Else
                            MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                    End Select
                ' This branch sees statuses that GetResponse returned without throwing. Here
                ' result "0" also shows a completion message, which the 200 branch does not.
                Case Else
                    Select Case PB_result_status
                        Case "0"
                            Text4.Text = ""
                            MsgBox("正常に処理が終了しました", MsgBoxStyle.Information)
                        Case "1"
                            MsgBox("軽度エラー（入力チェック、件数オーバー）が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "2"
                            MsgBox("重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "3"
                            MsgBox("システム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "4"
                            ' Within result "4", only code ESF0004 gets its own wording; any other
                            ' code falls back to the generic authentication error.
                            Select Case PB_code
                                Case "ESF0004"
                                    MsgBox("アプリケーション認証（ユーザー認証）エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                                Case Else
                                    MsgBox("認証エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            End Select
                        Case Else
                            MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                    End Select
            End Select
        Catch ex As WebException
            ' ProtocolError means the server did answer, so its body is read from ex.Response and
            ' run through the same table as a normal reply.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                '例外が発生したときはサーバから返されたエラーの内容を取得する
                'HttpWebResponse を取得
                Dim response1 As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' 受信したステータスコード
                Dim statuscode As Integer = CType(response1.StatusCode, Integer)
                '応答データを読み込むためのStreamReaderを作成
                Dim responseStream1 As System.IO.Stream = response1.GetResponseStream()
                ' The error body is read in full and both the reader and the response are closed
                ' before any message box can block.
                Dim sr1 As New IO.StreamReader(responseStream1)
                Dim value As String = sr1.ReadToEnd()
                sr1.Close()
                ' After this, only the parsed globals and statuscode are used.
                response1.Close()
                '値の取得
                PB_result_status = RpStrGet(value, "result_status")
                PB_code = RpStrGet(value, "code")
                '認証結果のチェック＆初期化
                Select Case statuscode
                    Case 200
                        Select Case PB_result_status
                            Case "0"
                                Text4.Text = ""
                            Case "1"
                                MsgBox("軽度エラー（入力チェック、件数オーバー）が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "2"
                                MsgBox("重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "3"
                                MsgBox("システム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "4"
                                MsgBox("認証エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case Else
                                MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        End Select
                    Case Else
                        Select Case PB_result_status
                            Case "0"
                                Text4.Text = ""
                                MsgBox("正常に処理が終了しました", MsgBoxStyle.Information)
                            Case "1"
                                MsgBox("軽度エラー（入力チェック、件数オーバー）が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "2"
                                MsgBox("重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "3"
                                MsgBox("システム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "4"
                                Select Case PB_code
                                    Case "ESF0004"
                                        MsgBox("アプリケーション認証（ユーザー認証）エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                                    Case Else
                                        MsgBox("認証エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                                End Select
                            Case Else
                                MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        End Select
                End Select
            Else
                'HTTP プロトコルエラー以外は例外をスロー
                Call Run_Enabled(0)
                ' Other WebException kinds have no response body, such as timeouts, connection
                ' failures, or a certificate refused by OnRemoteCertificateValidationCallback.
                ' These go to the caller after the controls are unlocked.
                Throw ex
            End If
        End Try
        ' Reached after any message or silent clear, so a failed logout leaves the form open and
        ' editable.
        Call Run_Enabled(0)
    End Sub

    ''' <summary>
    ''' Validates the three inputs, POSTs the login, and stores what the server returned. On HTTP
    ''' 200 with result "0" it shows the token, calls WriteIniFile with 0 and closes the form; every
    ''' other outcome shows a message and keeps the form open.
    ''' </summary>
    Private Sub Command1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Command1.Click
        'ログイン
        '入力チェック
        If Trim(Text1.Text) = "" Then
            MsgBox("契約番号を入力してください", MsgBoxStyle.Exclamation, "確認")
            ' Each check returns before Run_Enabled(1), so no unlock is needed on these early
            ' exits.
            Return
        End If
        If Trim(Text2.Text) = "" Then
            MsgBox("ﾕｰｻﾞｰ名を入力してください", MsgBoxStyle.Exclamation, "確認")
            Return
        End If
        If Trim(Text3.Text) = "" Then
            MsgBox("ﾊﾟｽﾜｰﾄﾞを入力してください", MsgBoxStyle.Exclamation, "確認")
            Return
        End If

        ' Every later exit must undo this. The success branch does it itself because its Exit Sub
        ' skips the call at the end.
        Call Run_Enabled(1)

        '【認証】
        Try
            '■ リクエスト作成
            'サーバ証明書の検証方法を設定する
            ServicePointManager.ServerCertificateValidationCallback =
                New System.Net.Security.RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
            'HttpWebRequest を作成
            Dim request As HttpWebRequest = Nothing
            ' A new request is built on each click, since HttpWebRequest objects are used once.
            request = DirectCast(WebRequest.Create(PB_ServerURL), HttpWebRequest)
            'HttpWebRequest.Proxy を取得
            request.Proxy = WebRequest.GetSystemWebProxy

            'メソッド
            request.Method = "POST"
            'プロトコルバージョン
            request.ProtocolVersion = HttpVersion.Version11
            'コンテンツタイプ
            request.ContentType = "application/json"
            'タイムアウト値
            request.Timeout = 30000
            'HTTPヘッダー追加
            '契約番号
            request.Headers.Add("x-client-login-id", Text1.Text)
            ' Uses the typed user name, not PB_UserName, so a new user can log in before the
            ' globals change.
            request.Headers.Add("x-login-id", Uri.EscapeDataString(Text2.Text & "(" & PB_DeviceID & ")"))
            ' The hash input is the contract number and password joined with no separator, for
            ' example "C1" and "pw" give "C1pw", escaped and then passed to SHA_1.
            request.Headers.Add("x-user-pass", SHA_1(Uri.EscapeDataString(Text1.Text & Text3.Text)))
            request.Headers.Add("x-application-id", PB_AppID)
            request.Headers.Add("x-device-kind", PB_DeviceKind)
            request.Headers.Add("x-device-id", PB_DeviceID)
            ' Access type "3" marks the login POST, as opposed to "2" on the DELETE requests.
            request.Headers.Add("x-access-type", "3")
            request.Headers.Add("x-request-time", Format(Now, "yyyyMMddHHmmss") & "000")
            request.Headers.Add("Authorization", PB_Authorization)

            '■ 受信
            'HttpWebResponse を取得
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            ' 受信したステータスコード
            Dim statuscode As Integer = CType(response.StatusCode, Integer)
            '受信したレスポンスデータを読み込む為のStreamを取得
            Dim responseStream As IO.Stream = response.GetResponseStream()
            '受信したレスポンスデータを読み込むためのStreamReaderを作成
            Dim sr As New IO.StreamReader(responseStream)
            'レスポンスデータをすべて読み込む
            Dim value As String = sr.ReadToEnd()
            'リソースを開放する
            sr.Close()

            'リクエストを閉じる
            response.Close()
            '値の取得
            PB_client_login_id = Text1.Text
            ' The typed values and every parsed field are stored before the status is checked, so
            ' a rejected login also replaces the globals, and the token may be empty.
            PB_UserName = Text2.Text
            PB_Password = Text3.Text
            ' PB_access_token is what Command3 and Command4 later send in x-user-pass.
            PB_access_token = RpStrGet(value, "access_token")
            PB_result_status = RpStrGet(value, "result_status")
            PB_code = RpStrGet(value, "code")
            ' PB_CorpID comes from the response, not from Text1, and is what the DELETE requests
            ' send as x-client-login-id.
            PB_CorpID = RpStrGet(value, "client_login_id")
            PB_contract_start = RpStrGet(value, "contract_start")
            PB_contract_end = RpStrGet(value, "contract_end")
            ' WriteIniFile is called with 1 for every parsed response. On success it is called
            ' again with 0 further down.
            Call WriteIniFile(1)
            '認証結果のチェック＆初期化
            Select Case statuscode
                ' HttpWebRequest normally raises 401 and 500 as a ProtocolError WebException, so
                ' these cases are mostly reached through the identical table in the Catch block.
                Case 401
                    Select Case PB_code
                        Case "ESF0004"
                            ' For ESF0004 the contract dates shown come from the INI file section
                            ' PB_SECTION2 as it reads after the WriteIniFile(1) call above, not
                            ' from this response.
                            PB_contract_start = GetIniString(PB_SECTION2, "contract_start", PB_AppPath & "\" & Gc_sIniFileName)
                            ' An 8-character value is split 4/2/2 with slashes, for example
                            ' "12345678" becomes "1234/56/78". Any other length, including empty,
                            ' shows "----/--/--".
                            If Len(PB_contract_start) = 8 Then
                                PB_contract_start = Mid$(PB_contract_start, 1, 4) & "/" & Mid$(PB_contract_start, 5, 2) & "/" & Mid$(PB_contract_start, 7, 2)
                            Else
                                PB_contract_start = "----/--/--"
                            End If
                            PB_contract_end = GetIniString(PB_SECTION2, "contract_end", PB_AppPath & "\" & Gc_sIniFileName)
                            If Len(PB_contract_end) = 8 Then
                                PB_contract_end = Mid$(PB_contract_end, 1, 4) & "/" & Mid$(PB_contract_end, 5, 2) & "/" & Mid$(PB_contract_end, 7, 2)
                            Else
                                PB_contract_end = "----/--/--"
                            End If
                            MsgBox("ユーザー認証エラー" & vbCrLf & "契約番号、ﾕｰｻﾞｰ名、ﾊﾟｽﾜｰﾄﾞ、契約期間を確認して、再度ﾛｸﾞｲﾝしてください" & vbCrLf & vbCrLf & "　契約開始：" & PB_contract_start & vbCrLf & "　契約終了：" & PB_contract_end, MsgBoxStyle.Exclamation)
                        Case "ESF0005"
                            MsgBox("端末認証エラー(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "ESF0012"
                            ' The licence-limit message leaves out the status and code, unlike the
                            ' other messages.
                            MsgBox("有効なアクセス数がライセンス数を超過しています。", MsgBoxStyle.Exclamation)
                        Case Else
                            MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                    End Select
                ' Only result values "2" and "3" have their own wording for a 500; any other value
                ' is reported as unexpected.
                Case 500
                    Select Case PB_result_status
                        Case "2"
                            MsgBox("サーバー処理に重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "3"
                            MsgBox("サーバー処理にシステム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case Else
                            MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                    End Select
                ' For a 200, result "1" is reported as data not found, and only "0" counts as a
                ' successful login.
                Case 200
                    Select Case PB_result_status
                        Case "1"
                            MsgBox("対象データが見つかりません(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        Case "0"
                            ' On success the token is shown and WriteIniFile is called with 0
                            ' before the form is unlocked and closed.
                            Text4.Text = PB_access_token
                            Call WriteIniFile(0)
                            Call Run_Enabled(0)
                            Me.Close()
                            ' Exit Sub skips the final Run_Enabled(0), which is why it is called
                            ' just above.
                            Exit Sub
                        Case Else
                            MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                    End Select
                Case Else
                    ' Any status other than 200, 401 or 500 gets the generic message, whatever its
                    ' result status.
                    MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
            End Select
        Catch ex As WebException
            ' The server answered with an error status, so its body is read and run through the
            ' same handling as the Try block.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                '例外が発生したときはサーバから返されたエラーの内容を取得する
                'HttpWebResponse を取得
                Dim response1 As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' 受信したステータスコード
                Dim statuscode As Integer = CType(response1.StatusCode, Integer)
                '応答データを読み込むためのStreamReaderを作成
                Dim responseStream1 As System.IO.Stream = response1.GetResponseStream()
                Dim sr1 As New IO.StreamReader(responseStream1)
                Dim value As String = sr1.ReadToEnd()
                sr1.Close()
                ' The response is closed before the message boxes below can block.
                response1.Close()
                '値の取得
                PB_client_login_id = Text1.Text
                PB_UserName = Text2.Text
                ' As in the Try block, the typed values and parsed fields replace the globals even
                ' though the login failed here.
                PB_Password = Text3.Text
                PB_access_token = RpStrGet(value, "access_token")
                PB_result_status = RpStrGet(value, "result_status")
                PB_code = RpStrGet(value, "code")
                PB_CorpID = RpStrGet(value, "client_login_id")
                PB_contract_start = RpStrGet(value, "contract_start")
                PB_contract_end = RpStrGet(value, "contract_end")

                ' WriteIniFile is called with 1 here as in the Try block, before the INI dates can
                ' be read back for ESF0004.
                Call WriteIniFile(1)
                '認証結果のチェック＆初期化
                Select Case statuscode
                    Case 401
                        Select Case PB_code
                            Case "ESF0004"
                                PB_contract_start = GetIniString(PB_SECTION2, "contract_start", PB_AppPath & "\" & Gc_sIniFileName)
                                If Len(PB_contract_start) = 8 Then
                                    PB_contract_start = Mid$(PB_contract_start, 1, 4) & "/" & Mid$(PB_contract_start, 5, 2) & "/" & Mid$(PB_contract_start, 7, 2)
                                Else
                                    PB_contract_start = "----/--/--"
                                End If
                                PB_contract_end = GetIniString(PB_SECTION2, "contract_end", PB_AppPath & "\" & Gc_sIniFileName)
                                If Len(PB_contract_end) = 8 Then
                                    PB_contract_end = Mid$(PB_contract_end, 1, 4) & "/" & Mid$(PB_contract_end, 5, 2) & "/" & Mid$(PB_contract_end, 7, 2)
                                Else
                                    PB_contract_end = "----/--/--"
                                End If
                                MsgBox("ユーザー認証エラー" & vbCrLf & "契約番号、ﾕｰｻﾞｰ名、ﾊﾟｽﾜｰﾄﾞ、契約期間を確認して、再度ﾛｸﾞｲﾝしてください" & vbCrLf & vbCrLf & "　契約開始：" & PB_contract_start & vbCrLf & "　契約終了：" & PB_contract_end, MsgBoxStyle.Exclamation)
                            Case "ESF0005"
                                MsgBox("端末認証エラー(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "ESF0012"
                                MsgBox("有効なアクセス数がライセンス数を超過しています。", MsgBoxStyle.Exclamation)
                            Case Else
                                MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        End Select
                    Case 500
                        Select Case PB_result_status
                            Case "2"
                                MsgBox("サーバー処理に重度エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "3"
                                MsgBox("サーバー処理にシステム障害が発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case Else
                                MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        End Select
                    ' A 200 rarely lands here, but if it does, result "0" is treated as a full
                    ' login, as in the Try block.
                    Case 200
                        Select Case PB_result_status
                            Case "1"
                                MsgBox("対象データが見つかりません(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                            Case "0"
                                Text4.Text = PB_access_token
                                Call WriteIniFile(0)
                                Call Run_Enabled(0)
                                ' Closing here also skips the Run_Enabled(0) at the end of the
                                ' method.
                                Me.Close()
                                Exit Sub
                            Case Else
                                MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                        End Select
                    Case Else
                        MsgBox("想定外のエラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
                End Select
            Else
                'HTTP プロトコルエラー以外は例外をスロー
                Call Run_Enabled(0)
                ' Non-protocol failures go to the caller with the form already unlocked, and none
                ' of the globals were changed.
                Throw ex
            End If
        End Try
        ' Reached after any message box, so the user can correct the inputs and retry.
        Call Run_Enabled(0)
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when there are no SSL policy errors. It is set on
    ''' ServicePointManager, so it applies to every request the process makes, and each handler
    ''' assigns it again before sending.
    ''' </summary>
    Private Function OnRemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' 検証エラーのない証明書のみ受け入れる
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Runs the same population as the Load event. Passing Nothing for the event arguments works
    ''' because the handler reads neither argument.
    ''' </summary>
    Sub Form1_PreLoad()
        ' PB_FrmCloseFlg is reset to 0 here as well.
        Form1_Load(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Called with 1 to lock the form for a blocking request; any other value unlocks it. The two
    ''' branches set the same controls in opposite states, except that Text4 keeps its background
    ''' colour in both.
    ''' </summary>
    Private Sub Run_Enabled(ByVal Sw As Byte)
        ' Errors are ignored so that a failure on one control does not leave the rest in a mixed
        ' state.
        On Error Resume Next

        Select Case Sw
            Case 1
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                Text1.BackColor = Color.LightGray
                Text2.BackColor = Color.LightGray
                Text3.BackColor = Color.LightGray
                Text1.Enabled = False
                Text2.Enabled = False
                Text3.Enabled = False
                Text4.Enabled = False
                Command1.Enabled = False
                Command2.Enabled = False
                Command3.Enabled = False
                ' Set together with the locked controls so the flag and the control state stay in
                ' step.
                PB_FrmCloseFlg = 1
                ' The requests are synchronous on the UI thread, so DoEvents lets the wait cursor
                ' and greyed controls paint before the call blocks.
                Application.DoEvents()
            ' Any value other than 1, including 0, takes this branch.
            Case Else
                Text1.Enabled = True
                Text2.Enabled = True
                Text3.Enabled = True
                Text4.Enabled = True
                Command1.Enabled = True
                Command2.Enabled = True
                Command3.Enabled = True
                Text1.BackColor = Color.White
                Text2.BackColor = Color.White
                Text3.BackColor = Color.White
                PB_FrmCloseFlg = 0
                Me.Cursor = System.Windows.Forms.Cursors.Default
        End Select

        ' Turns off the Resume Next handling before returning.
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Sends a logout DELETE with the stored token, ignoring its result and any WebException, then
    ''' logs in again with a POST built from the text boxes. Unlike Command1 it never closes the
    ''' form, and it reports every failure, including non-protocol ones, in a message box.
    ''' </summary>
    Public Sub Command4_Click(sender As Object, e As EventArgs) Handles Command4.Click
        Call Run_Enabled(1)


        '認証継続
        '【認証】
        '　※認証削除
        Dim statuscode As Integer
        ' statuscode is declared outside this Try so the second request can reuse it. It is
        ' overwritten before it is read there.
        Try
            '■ リクエスト作成
            'サーバ証明書の検証方法を設定する
            ServicePointManager.ServerCertificateValidationCallback =
                New System.Net.Security.RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
            'HttpWebRequest を作成
            Dim request As HttpWebRequest = Nothing
            ' The logout half sends the same headers as Command3 but parses nothing, so an error
            ' answer is dropped without a message.
            request = DirectCast(WebRequest.Create(PB_ServerURL), HttpWebRequest)
            'HttpWebRequest.Proxy を取得
            request.Proxy = WebRequest.GetSystemWebProxy

            'メソッド
            request.Method = "DELETE"

            'プロトコルバージョン
            request.ProtocolVersion = HttpVersion.Version11
            'コンテンツタイプ
            request.ContentType = "application/json"
            'タイムアウト値
            request.Timeout = 30000
            'HTTPヘッダー追加
            request.Headers.Add("x-client-login-id", PB_CorpID)
            request.Headers.Add("x-login-id", Uri.EscapeDataString(PB_UserName & "(" & PB_DeviceID & ")"))
            ' Uses the token from the previous login, so this DELETE happens before the globals
            ' are replaced below.
            request.Headers.Add("x-user-pass", Uri.EscapeDataString(PB_access_token))
            request.Headers.Add("x-application-id", PB_AppID)
            request.Headers.Add("x-device-kind", PB_DeviceKind)
            request.Headers.Add("x-device-id", Uri.EscapeDataString(PB_DeviceID))
            request.Headers.Add("x-access-type", "2")
            request.Headers.Add("x-request-time", Format(Now, "yyyyMMddHHmmss") & "000")
            request.Headers.Add("Authorization", PB_Authorization)

            'HttpWebResponse を取得
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)

            ' 受信したステータスコード
            statuscode = CType(response.StatusCode, Integer)

            '受信したレスポンスデータを読み込む為のStreamを取得
            Dim responseStream As IO.Stream = response.GetResponseStream()
            '受信したレスポンスデータを読み込むためのStreamReaderを作成
            Dim sr As New IO.StreamReader(responseStream)
            'レスポンスデータをすべて読み込む
            sr.ReadToEnd()
            'リソースを開放する
            sr.Close()

            'リクエストを閉じる
            response.Close()

        Catch ex As WebException
        End Try


        '再度、有効なアクセス数の数だけ、アクセス

        '【認証】
        Try
            '■ リクエスト作成
            'サーバ証明書の検証方法を設定する
            ServicePointManager.ServerCertificateValidationCallback =
                New System.Net.Security.RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
            'HttpWebRequest を作成
            Dim request As HttpWebRequest = Nothing
            ' The second half repeats Command1's login request, so a change to one request's
            ' headers must be made in both places.
            request = DirectCast(WebRequest.Create(PB_ServerURL), HttpWebRequest)
            'HttpWebRequest.Proxy を取得
            request.Proxy = WebRequest.GetSystemWebProxy

            'メソッド
            request.Method = "POST"
            'プロトコルバージョン
            request.ProtocolVersion = HttpVersion.Version11
            'コンテンツタイプ
            request.ContentType = "application/json"
            'タイムアウト値
            request.Timeout = 30000
            'HTTPヘッダー追加
            '契約番号
            request.Headers.Add("x-client-login-id", Text1.Text)
            ' Built from the text boxes, not the globals, so edited credentials take effect here.
            request.Headers.Add("x-login-id", Uri.EscapeDataString(Text2.Text & "(" & PB_DeviceID & ")"))
            ' The same SHA_1 input as in Command1: contract number and password joined with no
            ' separator, then escaped.
            request.Headers.Add("x-user-pass", SHA_1(Uri.EscapeDataString(Text1.Text & Text3.Text)))
            request.Headers.Add("x-application-id", PB_AppID)
            request.Headers.Add("x-device-kind", PB_DeviceKind)
            request.Headers.Add("x-device-id", PB_DeviceID)
            ' Access type "3" again marks a login POST.
            request.Headers.Add("x-access-type", "3")
            request.Headers.Add("x-request-time", Format(Now, "yyyyMMddHHmmss") & "000")
            request.Headers.Add("Authorization", PB_Authorization)

            '■ 受信
            'HttpWebResponse を取得
            Dim response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
            ' 受信したステータスコード
            statuscode = CType(response.StatusCode, Integer)
            '受信したレスポンスデータを読み込む為のStreamを取得
            Dim responseStream As IO.Stream = response.GetResponseStream()
            '受信したレスポンスデータを読み込むためのStreamReaderを作成
            Dim sr As New IO.StreamReader(responseStream)
            'レスポンスデータをすべて読み込む
            Dim value As String = sr.ReadToEnd()
            'リソースを開放する
            sr.Close()

            'リクエストを閉じる
            response.Close()
            '値の取得
            PB_client_login_id = Text1.Text
            ' As in Command1, the typed values and parsed fields replace the globals before the
            ' result is checked.
            PB_UserName = Text2.Text
            PB_Password = Text3.Text
            PB_access_token = RpStrGet(value, "access_token")
            PB_result_status = RpStrGet(value, "result_status")
            PB_code = RpStrGet(value, "code")
            PB_CorpID = RpStrGet(value, "client_login_id")
            PB_contract_start = RpStrGet(value, "contract_start")
            ' The contract dates are stored but not shown on any path of this method.
            PB_contract_end = RpStrGet(value, "contract_end")
            '認証結果のチェック
            If statuscode = 200 And PB_result_status = "0" Then
                ' Unlike Command1, success only refreshes the token box and calls WriteIniFile
                ' with 0, leaving the form open.
                Text4.Text = PB_access_token
                Call WriteIniFile(0)
            Else
                ' WriteIniFile is called with 1 on a rejected login, matching what Command1 calls
                ' before its checks.
                Call WriteIniFile(1)
                MsgBox("認証エラーが発生しました(HTTPｽﾃｰﾀｽ: " & statuscode & " 処理結果ｽﾃｰﾀｽ: " & PB_result_status & " ｴﾗｰｺｰﾄﾞ: " & PB_code & ")", MsgBoxStyle.Exclamation)
            End If

        Catch ex As WebException
            ' Any WebException, including an HTTP error status, ends here without reading the
            ' body, so PB_result_status and PB_code keep their earlier values.
            Call WriteIniFile(1)
            ' Only the exception message is shown, so no server error code appears here.
            MsgBox("認証エラーが発生しました(" & ex.Message & ")", MsgBoxStyle.Exclamation)
        End Try

        ' Reached on every path because nothing in this method exits early or rethrows.
        Call Run_Enabled(0)
    End Sub
End Class
