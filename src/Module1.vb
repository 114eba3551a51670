''' <summary>
''' Sets up shared state and starts the program: it reads connection settings and the previous
''' session's values from an ini file next to the executable, then drives Form1 in one of three
''' modes. Main records the executable's folder, sets the device ID from the first network adapter's
''' MAC address, and loads the ini values into the public fields through ReadIniFile. It then picks
''' a mode from the AD value. WriteIniFile saves the previous-session fields back through the same
''' profile-string helpers. Smaller helpers pull a quoted value out of text, hash text with SHA-1
''' and URL-encode text.
''' </summary>
Module Module1

    '定数領域
    '***************************************************************
    '** ini関連定数定義 開始
    Public Const Gc_sIniFileName As String = "CPLicence.ini"
    '** セクション定数定義
    Public Const PB_SECTION As String = "接続情報"
    ''' <summary>
    ''' ReadIniFile reads keys from this section and WriteIniFile writes them back, so both must use
    ''' the same key names.
    ''' </summary>
    Public Const PB_SECTION2 As String = "前回情報"

    '** APIの宣言
    Private Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
    ' ini関連定数定義 終了
    '***************************************************************

    ' iniファイル情報
    Public PB_AppPath As String
    ''' <summary>
    ''' The fields from here through PB_AD are filled by ReadIniFile from the connection section, in
    ''' the order they are read there.
    ''' </summary>
    Public PB_ServerURL As String
    Public PB_AppID As String
    Public PB_DeviceKind As String
    ''' <summary>
    ''' GetMACAddress sets this from a network adapter; the ini file never supplies it.
    ''' </summary>
    Public PB_DeviceID As String
    Public PB_Authorization As String
    Public PB_contentType As String
    ''' <summary>
    ''' This is held as text, but Main compares it with the numbers 1 and 2.
    ''' </summary>
    Public PB_AD As String

    ' 前回情報
    Public PB_client_login_id As String
    ''' <summary>
    ''' ReadIniFile fills these from the previous-session section, and WriteIniFile with Sw = 0
    ''' writes them back.
    ''' </summary>
    Public PB_UserName As String
    Public PB_Password As String
    Public PB_CorpID As String
    Public PB_access_token As String
    Public PB_device_id As String

    Public PB_result_status As String
    Public PB_code As String
    ''' <summary>
    ''' WriteIniFile saves the two contract fields, but ReadIniFile never reads them back.
    ''' </summary>
    Public PB_contract_start As String
    Public PB_contract_end As String

    Sub Main()
        Dim frmMain As New Form1
        Dim R As Boolean = False
        ' ReadIniFile and WriteIniFile build the ini path from this folder, so it must be set
        ' before either runs.
        PB_AppPath = System.IO.Path.GetDirectoryName( _
                     System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' Runs before the ini is read, so PB_DeviceID is already set even when loading fails.
        Call GetMACAddress()
        ' iniファイルの読み込み
        R = ReadIniFile()
        ' True means a required key was missing; ReadIniFile has already shown the message, so the
        ' program ends without using the form.
        If R = True Then
            Exit Sub
        End If

        ' The string is converted to a number for these tests, so an AD value of "01" also matches
        ' 1.
        If PB_AD = 1 Then
            frmMain.ShowDialog()
        ElseIf PB_AD = 2 Then
            ' The form is never shown on this path: its load step runs directly and then the
            ' handler is called with no event arguments.
            frmMain.Form1_PreLoad()
            frmMain.Command4_Click(frmMain, Nothing)
            frmMain.Close()
        Else
            frmMain.Form1_PreLoad()
            frmMain.Command3_Click(frmMain, Nothing)
            frmMain.Close()
        End If
        frmMain.Dispose()
    End Sub
    '指定されたKeyの値を文字列(String)で取り出す。
    Public Function RpStrGet(ByVal sRpAll As String, ByVal sRpKey As String) As String
        'Keyをもとにして、その値を文字列で返す
        'sRPall:取得対象全体for検索
        'sRPkey:キー
        Dim s As String = sRpAll
        ' L is where the key starts and j is the position just before the closing quote of its
        ' value.
        Dim j As Integer, L As Integer

        Dim sRtnStr As String = ""
        'キーを検索して、文字列を値を取り出す。
        L = InStr(s, sRpKey)
        If L > 0 Then
            ' The +3 skips the key's closing quote, the colon and the value's opening quote, so a
            ' space after the colon shifts the value. For example, with {"code":"A12"} and key
            ' code, L = 3, the value starts at 10, the next quote is at 13, so j = 12 and Mid
            ' takes 3 characters: A12.
            j = InStr(L + Len(sRpKey) + 3, s, """") - 1
            ' If no closing quote follows, InStr gives 0 and j is -1, so the result stays empty.
            If j > 0 Then
                sRtnStr = Mid(s, L + Len(sRpKey) + 3, j - (L + Len(sRpKey) + 3) + 1)
            End If
        End If
        Return sRtnStr
    End Function

    '文字列を SHA-1 でハッシュ化する
    Public Function SHA_1(sTXT As String) As String
        ' Hashing the UTF-8 bytes means the same text always gives the same digest, whatever the
        ' system code page.
        Dim byBuff As Byte() = System.Text.Encoding.UTF8.GetBytes(sTXT)
        Dim objSHA1 As System.Security.Cryptography.SHA1 = New System.Security.Cryptography.SHA1CryptoServiceProvider()
        Dim byHash As Byte() = objSHA1.ComputeHash(byBuff)
        Dim sHash As New System.Text.StringBuilder()
        For i As Integer = 0 To byHash.Length - 1
            sHash.AppendFormat("{0:X2}", byHash(i))
        Next
        ' The 20-byte digest becomes 40 hex digits; X2 gives upper case, such as AB, which is then
        ' lowered to ab.
        Return sHash.ToString().ToLower()
    End Function

    'ブラウザ(JavaScript)互換のURLエンコードを行う
    Public Function UrlEncodeUtf8(ByRef strSource As String) As String
        ' This late-bound COM control runs JScript's encodeURIComponent, so a space becomes %20
        ' and a&b becomes a%26b.
        Dim s = CreateObject("ScriptControl")
        s.Language = "Jscript"
        UrlEncodeUtf8 = s.CodeObject.encodeURIComponent(strSource)
        s = Nothing
    End Function

    '*****************************************************
    ' 関数名：取得関数
    ' 機能　：iniファイルから、値を取得する
    '*****************************************************
    Public Function ReadIniFile() As Boolean
        ' True means failure; the checks are nested so reading stops at the first missing key.
        Dim RTN As Boolean = False
        Dim sFileName As String

        ' iniファイルの設定
        sFileName = PB_AppPath & "\" & Gc_sIniFileName

        ' iniファイルから、接続情報を取得する
        PB_ServerURL = GetIniString(PB_SECTION, "ServerURL", sFileName)
        ' "not found" is the default passed in GetIniString, so a key whose real value is that
        ' text is also treated as missing. Fields read before a failure keep their new values.
        If PB_ServerURL = "not found" Then
            MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='ServerURL')", vbCritical, "ｴﾗｰ")
            RTN = True
        Else
            PB_AppID = GetIniString(PB_SECTION, "AppID", sFileName)
            If PB_AppID = "not found" Then
                MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='AppID')", vbCritical, "ｴﾗｰ")
                RTN = True
            Else
                PB_DeviceKind = GetIniString(PB_SECTION, "DeviceKind", sFileName)
                If PB_DeviceKind = "not found" Then
                    MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='DeviceKind')", vbCritical, "ｴﾗｰ")
                    RTN = True
                Else
                    PB_Authorization = GetIniString(PB_SECTION, "Authorization", sFileName)
                    If PB_Authorization = "not found" Then
                        MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='Authorization')", vbCritical, "ｴﾗｰ")
                        RTN = True
                    Else
                        PB_contentType = GetIniString(PB_SECTION, "contentType", sFileName)
                        If PB_contentType = "not found" Then
                            MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='contentType')", vbCritical, "ｴﾗｰ")
                            RTN = True
                        Else
                            PB_AD = GetIniString(PB_SECTION, "AD", sFileName)
                            If PB_AD = "not found" Then
                                MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='接続情報: 'ｷｰ'='AD')", vbCritical, "ｴﾗｰ")
                                RTN = True
                            Else
                                ' iniファイルから、前回情報を取得する
                                PB_client_login_id = GetIniString(PB_SECTION2, "KeiyakuNo", sFileName)
                                If PB_client_login_id = "not found" Then
                                    MsgBox("前回情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='KeiyakuNo')", vbCritical, "ｴﾗｰ")
                                    RTN = True
                                Else
                                    PB_UserName = GetIniString(PB_SECTION2, "UserName", sFileName)
                                    If PB_UserName = "not found" Then
                                        MsgBox("前回情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='UserName')", vbCritical, "ｴﾗｰ")
                                        RTN = True
                                    Else
                                        PB_Password = GetIniString(PB_SECTION2, "Password", sFileName)
                                        If PB_Password = "not found" Then
                                            MsgBox("前回情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='Password')", vbCritical, "ｴﾗｰ")
                                            RTN = True
                                        Else
                                            PB_access_token = GetIniString(PB_SECTION2, "UserTalken", sFileName)
                                            If PB_access_token = "not found" Then
                                                MsgBox("前回情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='UserTalken')", vbCritical, "ｴﾗｰ")
                                                RTN = True
                                            Else
                                                PB_CorpID = GetIniString(PB_SECTION2, "CorpID", sFileName)
                                                If PB_CorpID = "not found" Then
                                                    MsgBox("接続情報が取得できませんでした。('ｾｸｼｮﾝ'='前回情報: 'ｷｰ'='CorpID')", vbCritical, "ｴﾗｰ")
                                                    RTN = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' An empty value passes every check; only a missing key sets failure.
        ReadIniFile = RTN

    End Function

    '*****************************************************
    ' 関数名：更新関数
    ' 機能　：iniファイルを更新する
    '*****************************************************
    Public Function WriteIniFile(ByVal Sw As Byte) As Boolean
        Dim RTN As Boolean = False
        Dim sFileName As String

        ' iniファイルの設定
        sFileName = PB_AppPath & "\" & Gc_sIniFileName

        ' With Sw = 0 all seven saved values are written and RTN is set to OK. Any other Sw writes
        ' only RTN = NG and leaves the previous values in place.
        If Sw = 0 Then
            '前回情報
            WriteValueString(PB_SECTION2, "KeiyakuNo", PB_client_login_id, sFileName)
            WriteValueString(PB_SECTION2, "UserName", PB_UserName, sFileName)
            WriteValueString(PB_SECTION2, "Password", PB_Password, sFileName)
            WriteValueString(PB_SECTION2, "UserTalken", PB_access_token, sFileName)
            WriteValueString(PB_SECTION2, "CorpID", PB_CorpID, sFileName)
            WriteValueString(PB_SECTION2, "contract_start", PB_contract_start, sFileName)
            WriteValueString(PB_SECTION2, "contract_end", PB_contract_end, sFileName)
            WriteValueString(PB_SECTION2, "RTN", "OK", sFileName)
        Else
            WriteValueString(PB_SECTION2, "RTN", "NG", sFileName)
        End If
        ' The result is False on both paths.
        WriteIniFile = RTN

    End Function

    '*****************************************************
    ' 関数名：取得関数
    ' 機能　：iniファイルから、文字列の値を取得する
    ' 引数　：garSection(セクション指定文字列)
    '       ：garKey(キー指定文字列)
    '       ：garFileName(iniファイルのパス)
    '*****************************************************
    Function GetIniString(ByVal garSection As String, ByVal garKey As String, ByVal garFileName As String) As String

        ' The value comes back through this buffer because the API writes into caller-supplied
        ' memory.
        Dim outBuf As System.Text.StringBuilder
        Dim lpDefault As String

        'バッファの確保
        outBuf = New System.Text.StringBuilder(256)

        '値を取得する
        lpDefault = "not found"
        ' Only 255 characters are requested, which leaves room in the 256-character buffer.
        GetPrivateProfileString(garSection, garKey, lpDefault, outBuf, 255, garFileName)

        '戻り値はStringBuilderに格納されている
        GetIniString = outBuf.ToString

    End Function

    '/********************************************************/
    '/* 関数名：書込関数                                     */
    '/* 機能  ：iniファイルに、文字列の値を書き込む         */
    '/* 引数  ：garSection(セクション指定文字列)             */
    '/*       ：garKey(キー指定文字列)                       */
    '/*       ：garFileName(iniファイルのパス)               */
    '/********************************************************/
    Function WriteValueString(ByVal garSection As String, ByVal garKey As String, ByVal garValue As String, ByVal garFileName As String) As Long

        ' The function itself is never assigned, so it returns 0 whatever the call does.
        WritePrivateProfileString(garSection, garKey, garValue, garFileName)

    End Function

    '*****************************************************
    ' 関数名：取得関数
    ' 機能　：iniファイルから、数字の値を取得する
    ' 引数　：garSection(セクション指定文字列)
    '       ：garKey(キー指定文字列)
    '       ：garFileName(iniファイルのパス)
    '*****************************************************
    Function GetIniInt(ByVal garSection As String, ByVal garKey As String, ByVal garFileName As String) As String

        ' The declared default is 0, so a missing key comes back as "0".
        GetIniInt = CStr(GetPrivateProfileInt(garSection, garKey, 0, garFileName))

    End Function

    '*****************************************************
    ' 関数名：書込関数
    ' 機能　：iniファイルに、数字の値を書き込む
    ' 引数　：garSection(セクション指定文字列)
    '       ：garKey(キー指定文字列)
    '       ：garFileName(iniファイルのパス)
    '*****************************************************
    Function WriteIniInt(ByVal garSection As String, ByVal garKey As String, ByVal garValue As Integer, ByVal garFileName As String)

        ' The integer is stored as text, so 42 is written as 42.
        WritePrivateProfileString(garSection, garKey, CStr(garValue), garFileName)

    End Function

    '*****************************************************
    ' 関数名：ＭＡＣアドレス取得関数
    ' 機能　：ＰＣのＭＡＣアドレスを取得する
    '*****************************************************
    Public Function GetMACAddress()
        Dim objWMI, objNic
        Dim query As String
        ' Only adapters that report a MAC address are listed, so virtual adapters can appear too.
        query = "SELECT * FROM Win32_NetworkAdapter WHERE MACAddress IS NOT NULL"
        objWMI = GetObject("winmgmts:")
        For Each objNic In objWMI.ExecQuery(query)
            ' The first adapter returned wins, and its colons are stripped, leaving 12 hex digits.
            ' If the query returns nothing, PB_DeviceID keeps its earlier value.
            PB_DeviceID = Replace(objNic.MACAddress, ":", "")
            Exit For
        Next
    End Function

End Module
