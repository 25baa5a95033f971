' Checks a license against the web server named in My.Settings.web_url. login, logout, LCheck and
' GetLicenseDates each pass a mode word ("login", "logout", "check", "date") to Check_Server.
' Check_Server builds a form POST body from the identity arguments plus the MAC addresses of the
' machine's wired and Wi-Fi adapters, sends it in Shift_JIS, and returns the reply's leading
' number with the reply text after its first line feed. The public methods accept codes 0 and 10
' and show the text in an error box for any other code. No state is kept between calls: each call
' builds and disposes its own WebClient. The class also offers DPAPI string protection and an MD5
' hex helper.
Option Strict On
Option Explicit On

Public Class LicenseService
    Implements IWelvoNo

    '===================================================
    '機能：認証ログイン(login)
    '引数：ProgNO     プログラム番号
    '      AppCode    アプリケーションコード
    '　　　SerialNumber シリアルナンバー
    '      UserID     ユーザーID
    '      UserPass   ユーザーパス
    '　　　UserName    ユーザー名
    '      MsgFlag    表示フラグ(1:する 0:しない)
    '戻値：1 認証OK     :
    '     -1 認証NG(使用不可)
    '===================================================
    Public Function login(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String, _
                      ByVal MsgFlag As Integer _
                      ) As Integer Implements IWelvoNo.login
        ' The splash is created on every call but shown and closed only when MsgFlag is exactly 1,
        ' so any other value keeps it hidden.
        Dim splash As New SplashScreen1
        Dim chkResult As Integer
        Dim retMsg As String

        If MsgFlag = 1 Then
            splash.Show()
            splash.Refresh()
        End If
        retMsg = Nothing

        chkResult = Check_Server("login", _
                        ProgNO, AppCode, SerialNumber, _
                        UserID, UserPass, UserName, retMsg)

        ' Codes 0 and 10 both count as allowed. Every other value goes to the error box, including
        ' 100 (no adapter) and 101 (no connection), which Check_Server produces locally without a
        ' server reply.
        If chkResult = 0 Or chkResult = 10 Then
            login = 1   '-------------------- 検証結果 OK（許可）
        Else
            ' MsgBox blocks until dismissed, so a shown splash stays open behind the error and is
            ' closed only afterwards.
            MsgBox(retMsg, MsgBoxStyle.Critical, "ライセンス認証(login)エラー")
            login = -1   '-------------------- 検証結果 NG（使用不可）
        End If

        If MsgFlag = 1 Then
            splash.Close()
        End If

    End Function

    '===================================================
    '機能：認証ログアウト(logout)
    '引数：ProgNO     プログラム番号
    '      AppCode    アプリケーションコード
    '　　　SerialNumber シリアルナンバー
    '      UserID     ユーザーID
    '      UserPass   ユーザーパス
    '      UserName   ユーザー名
    '戻値：1 認証OK     :
    '     -1 認証NG(使用不可)
    '===================================================
    Public Function logout(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String _
                      ) As Integer Implements IWelvoNo.logout
        Dim chkResult As Integer
        Dim retMsg As String
        retMsg = Nothing

        ' Same flow as login with mode "logout", but with no splash; the error box is always shown
        ' on failure.
        chkResult = Check_Server("logout", _
                        ProgNO, AppCode, SerialNumber, _
                        UserID, UserPass, UserName, retMsg)
        If chkResult = 0 Or chkResult = 10 Then
            logout = 1   '-------------------- 検証結果 OK（許可）
        Else
            MsgBox(retMsg, MsgBoxStyle.Critical, "ライセンス認証(logout)エラー")
            logout = -1   '-------------------- 検証結果 NG（使用不可）
        End If

    End Function

    '===================================================
    '機能：認証チェック
    '引数：ProgNO     プログラム番号
    '      AppCode    アプリケーションコード
    '　　　SerialNumber シリアルナンバー
    '      UserID     ユーザーID
    '      UserPass   ユーザーPASS
    '      UserName   ユーザー名
    '戻値：1 認証OK     :
    '     -1 認証NG(使用不可)
    '===================================================
    Public Function LCheck(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String _
                      ) As Integer Implements IWelvoNo.LCheck
        Dim chkResult As Integer
        Dim retMsg As String
        retMsg = Nothing

        ' Mode "check" sends the same fields as login; only the prog_no value differs.
        chkResult = Check_Server("check", _
                        ProgNO, AppCode, SerialNumber, _
                        UserID, UserPass, UserName, retMsg)
        If chkResult = 0 Or chkResult = 10 Then
            LCheck = 1   '-------------------- 検証結果 OK（許可）
        Else
            MsgBox(retMsg, MsgBoxStyle.Critical, "ライセンス認証エラー")
            LCheck = -1   '-------------------- 検証結果 NG（使用不可）
        End If

    End Function

    '===================================================
    '機能：日付取得
    '引数：ProgNO     プログラム番号
    '      AppCode    アプリケーションコード
    '　　　SerialNumber シリアルナンバー
    '      UserID     ユーザーID
    '      UserPass   ユーザーパス
    '      UserName   ユーザー名
    '　　　lim_date    有効期限(yyyy/mm/dd)
    '      now_date   引数：now_date(yyyy/mm/dd)
    '      ModeFlag   処理区分
    '　　　　　　　　　 0     正常終了
    '                  1     サーバー結果コード10
    '戻値：true  OK     :
    '     false NG 
    '===================================================
    Public Function GetLicenseDates(ByVal ProgNO As Integer, _
                      ByVal AppCode As String, _
                      ByVal SerialNumber As String, _
                      ByVal UserID As String, _
                      ByVal UserPass As String, _
                      ByVal UserName As String, _
                      ByRef lim_date As String, _
                      ByRef now_date As String, _
                      ByRef ModeFlag As Integer _
                      ) As Boolean Implements IWelvoNo.GetLicenseDates
        Dim chkResult As Integer
        Dim retMsg As String
        retMsg = Nothing

        chkResult = Check_Server("date", _
                        ProgNO, AppCode, SerialNumber, _
                        UserID, UserPass, UserName, retMsg)
        If chkResult = 0 Or chkResult = 10 Then
            ' For a reply text like "X：<limit>" vbLf "Y：<now>", this takes everything after the
            ' first line feed and then everything after the first full-width colon, giving
            ' "<now>". Any further lines would stay in now_date.
            now_date = retMsg.Substring(retMsg.IndexOf(vbLf) + 1)
            now_date = now_date.Substring(now_date.IndexOf("：") + 1)

            ' This needs a line feed in retMsg. Without one, IndexOf returns -1 and Substring(0,
            ' -1) raises ArgumentOutOfRangeException. With one, the first line minus its label
            ' gives "<limit>".
            lim_date = retMsg.Substring(0, retMsg.IndexOf(vbLf))
            lim_date = lim_date.Substring(lim_date.IndexOf("：") + 1)

            ' ModeFlag tells the caller which accepted code arrived: 0 for server code 0, 1 for
            ' server code 10.
            ModeFlag = 0

            If chkResult = 10 Then
                ModeFlag = 1
            End If
            GetLicenseDates = True   '-------------------- 結果取得成功
        Else
            ' On failure lim_date, now_date and ModeFlag are left exactly as the caller passed
            ' them.
            MsgBox(retMsg, MsgBoxStyle.Critical, "日付取得エラー")
            GetLicenseDates = False   '-------------------- 結果取得失敗
        End If

    End Function

    '===================================================
    '機能：認証サーバーの検証
    '引数：mode       処理モード(check/login/logout)
    '      ProgNO     プログラム番号
    '      AppCode    アプリケーションコード
    '　　　SerialNumber シリアルナンバー
    '      UserID     ユーザーID
    '      UserPass   ユーザーパス
    '　　　UserName    ユーザー名
    '戻値：   0     正常終了
    '       : 
    '      1以上   エラー
    '===================================================
    Private Function Check_Server(ByVal mode As String, _
                        ByVal ProgNO As Integer, _
                        ByVal AppCode As String, _
                        ByVal SerialNumber As String, _
                        ByVal UserID As String, _
                        ByVal UserPass As String, _
                        ByVal UserName As String, _
                        ByRef retMsg As String _
                        ) As Integer
        ' Read on every call, so a changed setting applies to the next request.
        Dim web_url As String = My.Settings.web_url
        Dim encoding As System.Text.Encoding
        Dim pc_count As String
        Dim post_data As String
        Dim Ni As System.Net.NetworkInformation.NetworkInterface
        Dim prog_no, id, gpass, name, word, login_id, login_pass, retData As String
        Dim nic_cnt As Integer
        Dim pc_str As String
        Dim code As Double

        '変数初期化
        encoding = System.Text.Encoding.GetEncoding("shift_jis")
        ' Each field is key=value, and values are inserted as-is without URL escaping before being
        ' joined with "&".
        prog_no = "prog_no=" & mode                         'プログラム区分
        ' Format gives the plain decimal text, e.g. 12 becomes "id=12".
        id = "id=" & Format(ProgNO)                         'プログラムNO
        gpass = "gpass=" & AppCode                          'アプリケーションコード
        name = "name=" & UserName                           'ユーザーネーム
        word = "word=" & SerialNumber                       'シリアル番号
        login_id = "login_id=" & UserID           'ライセンスIDID
        login_pass = "login_pass=" & UserPass      'ライセンスパス

        'ＰＣ管理用エリア情報取得
        Dim NicArray() As System.Net.NetworkInformation.NetworkInterface = _
            System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        nic_cnt = 0
        pc_str = "pc="
        ' Only Ethernet and Wireless80211 interfaces are counted; loopback, tunnel and other types
        ' are skipped. Operational status is not tested, so disabled adapters of those types are
        ' listed too.
        For Each Ni In NicArray
            '有線または無線の時にカウント
            If System.Enum.GetName(GetType(System.Net.NetworkInformation.NetworkInterfaceType), Ni.NetworkInterfaceType) = "Ethernet" _
               Or System.Enum.GetName(GetType(System.Net.NetworkInformation.NetworkInterfaceType), Ni.NetworkInterfaceType) = "Wireless80211" Then
                '最初は:なし
                If nic_cnt <> 0 Then
                    ' The separator goes before every address except the first, so two adapters
                    ' give "pc=<mac1>:<mac2>". PhysicalAddress.ToString yields hex digits with no
                    ' separators.
                    pc_str = pc_str & ":"
                End If
                '有線または無線の時の物理アドレスを取得
                pc_str = pc_str & Ni.GetPhysicalAddress.ToString
                nic_cnt = nic_cnt + 1
            End If
        Next
        'ネットワークが無効
        If nic_cnt = 0 Then
            ' Returned before any request is made; callers show retMsg as the error text.
            retMsg = "ネットワークが有効ではありません."
            Return (100)


        End If
        ' pccount always equals the number of addresses joined into pc.
        pc_count = "pccount=" & Format(nic_cnt)
        '送信データ作成
        post_data = prog_no & "&" & id & "&" & gpass & "&" & name & "&" & word & "&" & pc_count & "&" & _
                              pc_str & "&" & login_id & "&" & login_pass

        'Webclientオブジェクトを作成
        Dim wc As New System.Net.WebClient()
        'POSTで送る文字コードを指定する
        wc.Encoding = encoding

        'HTTPプロトコルのヘッダ部を作成
        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        'データを送受信する
        Try
            ' UploadString posts the body with the form content type and decodes the reply using
            ' wc.Encoding. Any exception (name lookup, timeout, HTTP error status) becomes code
            ' 101, and Finally disposes the client on both paths.
            retData = wc.UploadString(web_url, post_data)
        Catch ex As Exception
            retMsg = "ライセンスサーバーに接続できませんでした."
            Return (101)
        Finally
            wc.Dispose()
        End Try

        ' Val reads only the leading numeric part: "10" vbLf "text" gives 10. A reply that does
        ' not start with a number gives 0, which callers accept.
        code = Val(retData)
        ' Keeps the text after the first line feed, trimmed of surrounding whitespace. With no
        ' line feed, IndexOf gives -1, so the whole reply, code included, becomes the message.
        retMsg = retData.Substring(retData.IndexOf(vbLf) + 1).Trim

        ' CInt rounds any fractional code to the nearest integer, with .5 going to the even
        ' neighbour.
        Return CInt(code)         '返却値は正常時0

    End Function
    '===================================================
    '機能：文字列の暗号化
    '引数：strSrc     暗号対象文字列
    '戻値：           暗号化文字列(エラー時は空文字)
    '===================================================
    Public Function ProtectedString(ByVal strSrc As String _
                        ) As String
        ' Encrypts the UTF-8 bytes with Windows DPAPI under the CurrentUser scope and returns
        ' Base64. Only the same Windows user, using the same entropy bytes in UnProtectedString,
        ' can reverse it.
        Dim srcBytes() As Byte
        Dim entropy() As Byte
        Try
            '認証データ取得
            srcBytes = System.Text.Encoding.UTF8.GetBytes(strSrc)
            ' This entropy must match the bytes used in UnProtectedString byte for byte, or
            ' Unprotect fails.
            entropy = System.Text.Encoding.UTF8.GetBytes("GARDENIA")

            Dim byteEncrypted As Byte() _
            = System.Security.Cryptography.ProtectedData.Protect( _
                srcBytes, entropy, Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(byteEncrypted)

        Catch ex As Exception
            ' Any failure, such as a Nothing input making GetBytes throw, yields "". Empty input
            ' still encrypts to non-empty Base64, so "" can only mean an error.
            Return ""
        End Try
    End Function

    '===================================================
    '機能：文字列の複合化
    '引数：strSrc     複合対象文字列
    '戻値：           複合化文字列(エラー時は空文字)
    '===================================================
    Public Function UnProtectedString(ByVal strSrc As String _
                        ) As String
        Dim entropy() As Byte
        Try
            ' Invalid Base64 throws FormatException here, and data from another user or altered
            ' bytes makes Unprotect throw. Both end in "".
            Dim byteDataToDecrypt As Byte() = Convert.FromBase64String(strSrc)
            entropy = System.Text.Encoding.UTF8.GetBytes("GARDENIA")
            Dim decryptedData As Byte() _
                = System.Security.Cryptography.ProtectedData.Unprotect(byteDataToDecrypt, _
                                                                        entropy, _
                                                                        Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.UTF8.GetString(decryptedData)

        Catch ex As Exception
            Return ""
        End Try
    End Function
    '===================================================
    '機能：MD5ハッシュ文字列作成
    '引数：input      変換対象文字列
    '戻値：           ハッシュ文字列
    '===================================================
    Public Function getMd5Hash(ByVal input As String) As String Implements IWelvoNo.getMd5Hash

        Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

        ' Encoding.Default depends on the system code page on .NET Framework, so non-ASCII input
        ' can hash differently on machines with different settings.
        Dim inputBytes As Byte() = System.Text.Encoding.Default.GetBytes(input)
        Dim hash As Byte() = md5.ComputeHash(inputBytes)

        Dim sb As New System.Text.StringBuilder()
        Dim i As Integer
        For i = 0 To hash.Length - 1
            ' "x2" writes each byte as two lowercase hex digits, e.g. 10 becomes "0a", so the
            ' 16-byte MD5 digest always gives 32 characters.
            sb.Append(hash(i).ToString("x2"))
        Next

        Return sb.ToString()

    End Function


End Class
