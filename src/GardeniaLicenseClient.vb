' Authenticates, checks and ends application licenses by posting form-encoded requests to a
' license server and turning its numeric reply codes into results for callers. Most public methods
' pick a mode word and call Check_Server, or Check_Server1 for the PC-number variants. These
' collect the MAC addresses of Ethernet and Wi-Fi adapters, read optional proxy settings from a
' DPAPI-protected value under the current user's registry, and post with WebClient. The first line
' of the reply becomes the code and the rest the message; locally, 100 means no usable adapter and
' 101 a failed connection. The login methods can show a splash form while waiting, and login1
' saves a server-assigned PC number to the registry.
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.Sockets
''' <summary>
''' The class holds no fields; every call builds a fresh request and WebClient, so calls share state
''' only through the registry and the process-wide ServicePointManager protocol setting.
''' </summary>
Public Class GardeniaLicenseClient
    Implements IGardeniaLicense


    ''#############################################################################
    '' ログイン処理
    ''#############################################################################
    Public Function login(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                               ByVal MsgFlag As Integer) As Integer Implements IGardeniaLicense.login

        ' Result mapping: 1 for server codes 0 or 10, 20 for a PC-limited license, -99 for code
        ' 100 or 101, and -1 for any other code after the message is shown.
        Dim retVal As Integer

        ' The splash form is created on every call but is shown and closed only when MsgFlag is 1,
        ' so callers can suppress it for silent checks.
        Dim WaitFrm As New SplashScreen1

        If MsgFlag = 1 Then
            WaitFrm.Show()
            WaitFrm.Refresh()
        End If

        Dim RetMsg As String = Nothing

        Dim RetCode As Integer = Check_Server("login", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            retVal = 1
        ElseIf RetCode = 20 Then  'PC限定ライセンス
            retVal = 20
        Else
            ''予期せぬJSONステータス：リターンコード・メッセージ
            MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証(login)エラー")
            retVal = -1
            ' 100 and 101 are the codes Check_Server returns for no usable adapter and a failed
            ' connection, so -99 lets callers tell these apart from a license refusal.
            If RetCode = 101 Or RetCode = 100 Then
                retVal = -99
            End If
        End If
        If MsgFlag = 1 Then
            WaitFrm.Close()
        End If
        Return retVal
    End Function

    Public Function login1(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                               ByRef UserPcno As String, _
                               ByVal MsgFlag As Integer) As Integer Implements IGardeniaLicense.login1

        ' This variant also exchanges a PC number: UserPcno is sent with the request and
        ' overwritten with the number on the reply's second line.
        Dim retVal As Integer
        Dim OldUserPcno As String

        Dim WaitFrm As New SplashScreen1

        If MsgFlag = 1 Then
            WaitFrm.Show()
            WaitFrm.Refresh()
        End If

        Dim RetMsg As String = Nothing
        ' The incoming number is kept so that the registry is written only when the server returns
        ' a different one.
        OldUserPcno = UserPcno
        Dim RetCode As Integer = Check_Server1("login1", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, UserPcno, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            retVal = 1
            If OldUserPcno <> UserPcno Then
                SetRegValue("Software\GARDENIA Applications\ElviNix", "PCNO", UserPcno)
            End If
        ElseIf RetCode = 20 Then  'PC限定ライセンス:登録確認
            retVal = 20
            ' MsgBox returns 2 for Cancel, and cancelling the registration prompt ends with -1
            ' without sending a second request.
            If MsgBox(RetMsg, MsgBoxStyle.Question Or MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel, "PC限定ライセンスの登録確認") = 2 Then
                retVal = -1
            Else
                ' Pressing OK sends mode login2 to register this PC; for example, a reply code of
                ' 0 gives 1 and saves the returned PC number.
                RetCode = Check_Server1("login2", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, UserPcno, RetMsg)
                If RetCode = 0 Or RetCode = 10 Then
                    retVal = 1
                    ' After a successful registration the number is saved even if it did not
                    ' change.
                    SetRegValue("Software\GARDENIA Applications\ElviNix", "PCNO", UserPcno)
                Else
                    If OldUserPcno <> UserPcno Then
                        SetRegValue("Software\GARDENIA Applications\ElviNix", "PCNO", UserPcno)
                    End If
                    ''予期せぬJSONステータス：リターンコード・メッセージ
                    MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証(login)エラー")
                    retVal = -1
                    ' In this branch only 101 maps to -99, so a reply of 100 yields -1.
                    If RetCode = 101 Then
                        retVal = -99
                    End If
                End If
            End If
        Else
            ''予期せぬJSONステータス：リターンコード・メッセージ
            MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証(login)エラー")
            retVal = -1
            If RetCode = 101 Or RetCode = 100 Then
                retVal = -99
            End If
        End If
        If MsgFlag = 1 Then
            WaitFrm.Close()
        End If
        Return retVal
    End Function

    Public Function login2(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                               ByRef UserPcno As String, _
                               ByVal MsgFlag As Integer) As Integer Implements IGardeniaLicense.login2

        ' Sends mode login2 directly, which registers the PC without the confirmation prompt;
        ' UserPcno is updated from the reply but, unlike login1, it is not written to the
        ' registry, and only 101 maps to -99.
        Dim retVal As Integer

        Dim WaitFrm As New SplashScreen1

        If MsgFlag = 1 Then
            WaitFrm.Show()
            WaitFrm.Refresh()
        End If

        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server1("login2", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, UserPcno, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            retVal = 1
        Else
            ''予期せぬJSONステータス：リターンコード・メッセージ
            MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証(login)エラー")
            retVal = -1
            If RetCode = 101 Then
                retVal = -99
            End If
        End If
        If MsgFlag = 1 Then
            WaitFrm.Close()
        End If
        Return retVal
    End Function

    ''#############################################################################
    '' 起動ライセンス・時限ライセンス終了処理
    ''#############################################################################
    Public Function logout(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Integer Implements IGardeniaLicense.logout

        ' Sends mode logout to end a startup or timed license; there is no splash form and no -99
        ' case, so every code other than 0 or 10 shows the message and returns -1.
        Dim retVal As Integer


        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server("logout", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            retVal = 1
        Else
            ''予期せぬJSONステータス：リターンコード・メッセージ
            MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証(logout)エラー")
            retVal = -1
        End If

        Return retVal
    End Function


    ''#############################################################################
    '' ライセンス認証チェック処理
    ''#############################################################################
    Public Function LCheck(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) _
                                As Integer Implements IGardeniaLicense.LCheck

        ' Sends mode check; codes 0 and 10 give 1, and any other code shows the message and gives
        ' -1.
        Dim retVal As Integer


        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server("check", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            retVal = 1
        Else
            ''予期せぬJSONステータス：リターンコード・メッセージ
            MsgBox(RetMsg, MsgBoxStyle.Critical, "ライセンス認証エラー")
            retVal = -1
        End If

        Return retVal
    End Function

    ''#############################################################################
    '' 現在の日付を取得する関数
    ''#############################################################################
    Public Function CheckDateLimit(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                              ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                              ByRef lim_date As String, ByRef now_date As String, ByRef ModeFlag As Integer) As Boolean Implements IGardeniaLicense.CheckDateLimit


        ' On success the reply message is expected to hold two lines, the limit first and the
        ' current date second, each with a label that ends in a full-width colon; the text after
        ' that colon is returned.
        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server("date", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Or RetCode = 10 Then
            ' Example: the message "L：v1" LF "N：v2" gives lim_date "v1" and now_date "v2"; if
            ' there is no colon, IndexOf returns -1 and the whole line is kept.
            now_date = RetMsg.Substring(RetMsg.IndexOf(Chr(10)) + 1)
            now_date = now_date.Substring(now_date.IndexOf("：") + 1)
            lim_date = RetMsg.Substring(0, RetMsg.IndexOf(Chr(10)))
            lim_date = lim_date.Substring(lim_date.IndexOf("：") + 1)
            ' ModeFlag is 1 for code 10 and 0 for code 0; on failure it keeps the caller's value,
            ' and no message is shown.
            ModeFlag = 0
            If RetCode = 10 Then
                ModeFlag = 1
            End If
            Return True
        Else
            now_date = ""
            lim_date = ""
            Return False
        End If

    End Function

    ''#############################################################################
    '' 現在の時間を取得する関数
    ''#############################################################################
    Public Function CheckTimeDifference(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                              ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                              ByRef diff As Long, ByRef now_time As String, ByRef ModeFlag As Integer) As Boolean Implements IGardeniaLicense.CheckTimeDifference

        ' Only code 0 counts as success here, while the date check also accepts 10.
        Dim RetMsg As String = Nothing

        Dim RetCode As Integer = Check_Server("time", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Then
            ' The server time is the text after the full-width colon on the second line; DateDiff
            ' parses it and diff is the absolute gap in seconds from the local clock, so server
            ' 10:00:00 against local 10:00:45 gives 45.
            now_time = RetMsg.Substring(RetMsg.IndexOf(Chr(10)) + 1)
            now_time = now_time.Substring(now_time.IndexOf("：") + 1)
            ModeFlag = 0
            CheckTimeDifference = True
            diff = System.Math.Abs(DateDiff("s", now_time, Now))
        Else
            MsgBox(RetMsg, MsgBoxStyle.Critical, "時刻取得エラー")
            CheckTimeDifference = False
            ' On failure the message is shown and diff is 0, while now_time and ModeFlag keep the
            ' caller's values.
            diff = 0
        End If

    End Function

    ''#############################################################################
    '' NICの数を取得する関数
    ''#############################################################################
    Public Function Get_Nic(ByRef retMsg As String, ByRef NicMsg As String) As Integer Implements IGardeniaLicense.Get_Nic

        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
        ' The adapter filter and colon-joined format are the same ones the request builders use,
        ' so NicMsg matches the pc value they send; for example, two adapters give "A:B" and a
        ' return of 2.
        Dim ary As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        Dim nic As NetworkInterface
        Dim MacCount As Integer = 0
        Dim MacMsg As String = ""
        For Each nic In ary
            ' The type is compared by enum name, so only Ethernet and Wireless80211 adapters
            ' count, whatever their operational state; loopback, tunnel and other types are
            ' skipped.
            If System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Ethernet" Or _
               System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Wireless80211" Then
                If MacCount <> 0 Then
                    MacMsg = MacMsg & ":"
                End If
                MacMsg = MacMsg & nic.GetPhysicalAddress.ToString
                MacCount = MacCount + 1
            End If
        Next
        NicMsg = MacMsg

        ' With no matching adapter the result is -1 and retMsg gets a fixed error text; on success
        ' retMsg is left untouched.
        If MacCount = 0 Then
            retMsg = "ネットワークが有効ではありません."
            Get_Nic = -1
        Else
            Get_Nic = MacCount
        End If

    End Function

    ''#############################################################################
    '' 一時停止ライセンス処理
    ''#############################################################################
    Public Function IsLocked(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Boolean Implements IGardeniaLicense.IsLocked

        ' True only when the server replies with code 2, which marks a suspended license;
        ' connection failures and all other codes give False without any message.
        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server("lock", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 2 Then   '一時停止ライセンス
            IsLocked = True
        Else
            IsLocked = False
        End If

        Return IsLocked
    End Function

    ''#############################################################################
    '' 回避ライセンス処理
    ''#############################################################################
    Public Function Avoid(ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                              ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String) As Boolean Implements IGardeniaLicense.Avoid

        ' True only for reply code 0 to mode avoid; code 10, refusals and connection failures give
        ' False silently.
        Dim RetMsg As String = Nothing
        Dim RetCode As Integer = Check_Server("avoid", ProgNO, AppCode, SerialNumber, UserID, UserPass, UserName, RetMsg)
        If RetCode = 0 Then
            Avoid = True
        Else
            Avoid = False
        End If

        Return Avoid
    End Function

    ''' <summary>
    ''' Builds and posts a single request and returns the reply's numeric code, setting retMsg to
    ''' the reply text after the first line or to a locally built error text; it returns 100 before
    ''' any network use when no adapter qualifies, and 101 when the request throws.
    ''' </summary>
    Private Function Check_Server(ByVal mode As String, ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                               ByRef retMsg As String) As Integer

        Dim WebApp As String = "https://license-server.example/license"
        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")

        ' Each value is percent-encoded from its Shift_JIS bytes, which matches the WebClient
        ' encoding, so Japanese text reaches the server in that charset. The mode word goes in
        ' prog_no and the numeric ProgNO goes in id.
        Dim sendStr_Prog As String = "prog_no=" & FormEncode(mode, enc)
        ' Format with an empty pattern gives the plain integer text, so 12 becomes "12".
        Dim sendStr_ID_Number As String = "id=" & Format(ProgNO, "")
        Dim sendStr_AppCode As String = "gpass=" & FormEncode(AppCode, enc)
        Dim sendStr_UserName As String = "name=" & FormEncode(UserName, enc)
        Dim sendStr_SerialNumber As String = "word=" & FormEncode(SerialNumber, enc)
        Dim sendStr_login_id As String = "login_id=" & FormEncode(UserID, enc)
        Dim sendStr_login_pass As String = "login_pass=" & FormEncode(UserPass, enc)
        ' The pc field lists each Ethernet or Wi-Fi MAC as 12 hex digits joined by colons, as in
        ' pc=001122334455:66778899AABB, and pccount carries how many were listed.
        Dim ary As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        Dim nic As NetworkInterface
        Dim MacCount As Integer = 0
        Dim MacStr As String = "pc="
        For Each nic In ary
            If System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Ethernet" Or _
               System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Wireless80211" Then
                If MacCount <> 0 Then
                    MacStr = MacStr & ":"
                End If
                MacStr = MacStr & nic.GetPhysicalAddress.ToString
                MacCount = MacCount + 1
            End If
        Next
        If MacCount = 0 Then
            retMsg = "ネットワークが有効ではありません."
            Return 100
        End If

        Dim sendStr_Pccount As String = "pccount=" & Format(MacCount, "")

        Dim sndstr As String = sendStr_Prog & "&" & sendStr_ID_Number & "&" & sendStr_AppCode & "&" & sendStr_UserName & "&" _
            & sendStr_SerialNumber & "&" & sendStr_Pccount & "&" & MacStr & "&" & sendStr_login_id & "&" & sendStr_login_pass

        Dim ProxyStr As String
        Dim UseProxy As Boolean = False
        Dim NeedProxyAuth As Boolean = False
        Dim ProxyServerName As String = ""
        Dim ProxyPortNo As String = ""
        Dim ProxyUser As String = ""
        Dim ProxyPass As String = ""

        ' A missing key or value reads as empty and means a direct connection. Otherwise the value
        ' is decrypted with UnProtectedString, and a failed decryption also yields an empty
        ' string, which matches no proxy mode.
        ProxyStr = GetRegValue("Software\GARDENIA Applications\ElviNix", "PROXY")
        If ProxyStr <> "" Then
            '暗号のあるデータを解凍して、ProxyStrに返す
            ProxyStr = UnProtectedString(ProxyStr)
            ' The decrypted fields are separated by ※ and field 0 picks the mode. 0 means no
            ' proxy. 1 means explicit settings, with fields 1 to 5 holding the auth flag, host,
            ' port, user and password. 2 passes the four variables to
            ' ClassLibrary3.Class1.FuncProxy and then decides the proxy and authentication from
            ' their values.
            Dim addrdata() As String = ProxyStr.Split("※"c)
            If addrdata(0) = "0" Then
                UseProxy = False
            ElseIf addrdata(0) = "1" Then
                UseProxy = True
                If addrdata(1) = "0" Then
                    NeedProxyAuth = False
                Else
                    NeedProxyAuth = True
                End If
                ProxyServerName = addrdata(2)
                ProxyPortNo = addrdata(3)
                ProxyUser = addrdata(4)
                ProxyPass = addrdata(5)
            ElseIf addrdata(0) = "2" Then
                UseProxy = True
                ClassLibrary3.Class1.FuncProxy(ProxyServerName, ProxyPortNo, ProxyUser, ProxyPass)
                If ProxyServerName = "" Then
                    UseProxy = False
                Else
                    UseProxy = True
                End If
                If ProxyUser = "" Then
                    NeedProxyAuth = False
                Else
                    NeedProxyAuth = True
                End If
            End If

        End If

        '---2024.03.04
        '---ServicePointManagerのSecurityプロトコルを設定する。
        '---
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        '接続設定
        Dim wc As New WebClient
        ' TLS 1.2 is set for the whole process just above, which affects every later request in
        ' the process. The Shift_JIS encoding here encodes the request body and decodes the reply.
        wc.Encoding = enc
        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Dim resBody As String

        Try
            If UseProxy = True Then
                'プロキシ情報をセット
                Dim proxyObj As New WebProxy("http://" & ProxyServerName & ":" & ProxyPortNo & "/")
                If NeedProxyAuth = True Then
                    proxyObj.Credentials = New NetworkCredential(ProxyUser, ProxyPass)
                    wc.Proxy = proxyObj
                Else
                    wc.Proxy = proxyObj
                End If
            End If
            'データを送信し、また受信する
            resBody = wc.UploadString(WebApp, sndstr)


        Catch ex As WebException
            ' The error text lists the WebException status and message, any inner exception
            ' message, the socket error code when the cause is a SocketException, and for protocol
            ' errors the HTTP status code and description, each on its own CR LF line.
            Dim st As String = ex.Status & ":" & ex.Message
            retMsg = "ライセンスサーバーに接続できませんでした." & Chr(&HD) & Chr(&HA) & "[Status=" & st & "]"
            If Not ex.InnerException Is Nothing Then
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & "[" & ex.InnerException.Message & "]"
                If TypeOf ex.InnerException Is SocketException Then
                    retMsg = retMsg & Chr(&HD) & Chr(&HA) & "[" & DirectCast(ex.InnerException, SocketException).ErrorCode & "]"
                End If
            End If

            If ex.Status = WebExceptionStatus.ProtocolError Then
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & _
                "Status Code : " & DirectCast(ex.Response, HttpWebResponse).StatusCode
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & _
                "Status Description : " & DirectCast(ex.Response, HttpWebResponse).StatusDescription
            End If

            Return 101

        Catch ex As Exception
            retMsg = "ライセンスサーバーに接続できませんでした." & Chr(&HD) & Chr(&HA) & "[" & ex.Message & "]"
            Return 101

        Finally
            wc.Dispose()
        End Try

        ' Val reads the number at the start of the reply, so "10" LF "OK" gives 10; the Double is
        ' converted to the Integer return value.
        Dim RetuenCode As Double = Val(resBody)
        ' retMsg is everything after the first LF, trimmed; when there is no LF, IndexOf returns
        ' -1 and the whole body is kept.
        retMsg = resBody.Substring(resBody.IndexOf(Chr(10)) + 1).Trim
        Return RetuenCode
    End Function

    ''' <summary>
    ''' Sends the same request as Check_Server plus login_pcno carrying UserPcno, and reads the
    ''' reply as three LF-separated lines: the code, the PC number and the message. UserPcno is
    ''' overwritten from the reply whatever the code.
    ''' </summary>
    Private Function Check_Server1(ByVal mode As String, ByVal ProgNO As Integer, ByVal AppCode As String, ByVal SerialNumber As String, _
                               ByVal UserID As String, ByVal UserPass As String, ByVal UserName As String, _
                               ByRef UserPcno As String, _
                               ByRef retMsg As String) As Integer

        Dim WebApp As String = "https://license-server.example/license"
        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")

        Dim sendStr_Prog As String = "prog_no=" & FormEncode(mode, enc)
        Dim sendStr_ID_Number As String = "id=" & Format(ProgNO, "")
        Dim sendStr_AppCode As String = "gpass=" & FormEncode(AppCode, enc)
        Dim sendStr_UserName As String = "name=" & FormEncode(UserName, enc)
        Dim sendStr_SerialNumber As String = "word=" & FormEncode(SerialNumber, enc)
        Dim sendStr_login_id As String = "login_id=" & FormEncode(UserID, enc)
        Dim sendStr_login_pass As String = "login_pass=" & FormEncode(UserPass, enc)
        ' FormEncode turns a Nothing PC number into an empty value, so a first login with no
        ' stored number still sends the field.
        Dim sendStr_login_pcno As String = "login_pcno=" & FormEncode(UserPcno, enc)
        Dim ary As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        Dim nic As NetworkInterface
        Dim MacCount As Integer = 0
        Dim MacStr As String = "pc="
        For Each nic In ary
            If System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Ethernet" Or _
               System.Enum.GetName(GetType(NetworkInterfaceType), nic.NetworkInterfaceType) = "Wireless80211" Then
                If MacCount <> 0 Then
                    MacStr = MacStr & ":"
                End If
                MacStr = MacStr & nic.GetPhysicalAddress.ToString
                MacCount = MacCount + 1
            End If
        Next
        If MacCount = 0 Then
            retMsg = "ネットワークが有効ではありません."
            Return 100
        End If

        Dim sendStr_Pccount As String = "pccount=" & Format(MacCount, "")

        Dim sndstr As String = sendStr_Prog & "&" & sendStr_ID_Number & "&" & sendStr_AppCode & "&" & sendStr_UserName & "&" _
            & sendStr_SerialNumber & "&" & sendStr_Pccount & "&" & MacStr & "&" & sendStr_login_id & "&" & sendStr_login_pass _
            & "&" & sendStr_login_pcno

        Dim ProxyStr As String
        Dim UseProxy As Boolean = False
        Dim NeedProxyAuth As Boolean = False
        Dim ProxyServerName As String = ""
        Dim ProxyPortNo As String = ""
        Dim ProxyUser As String = ""
        Dim ProxyPass As String = ""

        ProxyStr = GetRegValue("Software\GARDENIA Applications\ElviNix", "PROXY")
        If ProxyStr <> "" Then
            '暗号のあるデータを解凍して、ProxyStrに返す
            ProxyStr = UnProtectedString(ProxyStr)
            Dim addrdata() As String = ProxyStr.Split("※"c)
            If addrdata(0) = "0" Then
                UseProxy = False
            ElseIf addrdata(0) = "1" Then
                UseProxy = True
                If addrdata(1) = "0" Then
                    NeedProxyAuth = False
                Else
                    NeedProxyAuth = True
                End If
                ProxyServerName = addrdata(2)
                ProxyPortNo = addrdata(3)
                ProxyUser = addrdata(4)
                ProxyPass = addrdata(5)
            ElseIf addrdata(0) = "2" Then
                UseProxy = True
                ClassLibrary3.Class1.FuncProxy(ProxyServerName, ProxyPortNo, ProxyUser, ProxyPass)
                If ProxyServerName = "" Then
                    UseProxy = False
                Else
                    UseProxy = True
                End If
                If ProxyUser = "" Then
                    NeedProxyAuth = False
                Else
                    NeedProxyAuth = True
                End If
            End If

        End If
        '---2024.03.04
        '---ServicePointManagerのSecurityプロトコルを設定する。
        '---
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        '接続設定
        Dim wc As New WebClient()
        wc.Encoding = enc
        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Dim resBody As String

        Try
            If UseProxy = True Then
                'プロキシ情報をセット
                Dim proxyObj As New WebProxy("http://" & ProxyServerName & ":" & ProxyPortNo & "/")
                If NeedProxyAuth = True Then
                    proxyObj.Credentials = New NetworkCredential(ProxyUser, ProxyPass)
                    wc.Proxy = proxyObj
                Else
                    wc.Proxy = proxyObj
                End If
            End If
            'データを送信し、また受信する
            resBody = wc.UploadString(WebApp, sndstr)

        Catch ex As WebException
            Dim st As String = ex.Status & ":" & ex.Message
            retMsg = "ライセンスサーバーに接続できませんでした." & Chr(&HD) & Chr(&HA) & "[Status=" & st & "]"
            If Not ex.InnerException Is Nothing Then
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & "[" & ex.InnerException.Message & "]"
                If TypeOf ex.InnerException Is SocketException Then
                    retMsg = retMsg & Chr(&HD) & Chr(&HA) & "[" & DirectCast(ex.InnerException, SocketException).ErrorCode & "]"
                End If
            End If

            If ex.Status = WebExceptionStatus.ProtocolError Then
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & _
                "Status Code : " & DirectCast(ex.Response, HttpWebResponse).StatusCode
                retMsg = retMsg & Chr(&HD) & Chr(&HA) & _
                "Status Description : " & DirectCast(ex.Response, HttpWebResponse).StatusDescription
            End If

            Return 101

        Catch ex As Exception
            retMsg = "ライセンスサーバーに接続できませんでした." & Chr(&HD) & Chr(&HA) & "[" & ex.Message & "]"
            Return 101

        Finally
            wc.Dispose()
        End Try

        Dim str1() As String
        ' Example: the reply "0" LF "P1" LF "msg" gives code 0, UserPcno "P1" and retMsg "msg";
        ' unlike Check_Server, the message is not trimmed and any later lines are dropped.
        str1 = Split(resBody, Chr(10))
        Dim RetuenCode As Double = Val(str1(0))
        If Int(RetuenCode) = 0 Or Int(RetuenCode) = 10 Then
            UserPcno = str1(1)
            retMsg = str1(2)
        Else
            UserPcno = str1(1)
            retMsg = str1(2)
        End If

        Return RetuenCode
    End Function

    '' -------------------------------------------------------------------------
    '' 接続確認
    '' -------------------------------------------------------------------------
    Public Function Check_Net(ByVal mode As Integer, ByRef retMsg As String) As Integer Implements IGardeniaLicense.Check_Net
        '---2024.03.04
        '---ServicePointManagerのSecurityプロトコルを設定する。
        '---
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Tests reachability by posting prog_no=test. Mode 2 targets a separate check address and
        ' every other mode targets the license server. Mode 3 also goes through the system proxy
        ' with the logged-on user's default credentials. Any exception gives 101 with its message,
        ' and a reply is parsed as in Check_Server.
        Dim wc As New WebClient
        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
        wc.Encoding = enc
        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Dim WebApp As String = ""
        If mode = 2 Then
            WebApp = "http://connection-check.example/check"
        Else
            WebApp = "https://license-server.example/license"
        End If
        Dim sendStr As String = "prog_no=test"
        Dim resBody As String
        Try
            If mode = 3 Then
                wc.Proxy = WebRequest.GetSystemWebProxy
                wc.Credentials = CredentialCache.DefaultCredentials
            End If
            resBody = wc.UploadString(WebApp, sendStr)
        Catch ex As Exception
            retMsg = "サーバーに接続できませんでした." & Chr(&HD) & Chr(&HA) & "[" & ex.Message & "]"
            Return 101
        Finally
            wc.Dispose()
        End Try
        Dim RetuenCode As Double = Val(resBody)
        retMsg = resBody.Substring(resBody.IndexOf(Chr(10)) + 1).Trim
        Return RetuenCode
    End Function

    ''' <summary>
    ''' Encrypts the text with Windows DPAPI for the current user, adding the UTF-8 bytes of a fixed
    ''' entropy string, and returns Base64, so UnProtectedString can reverse it only under the same
    ''' Windows user. Any failure returns an empty string.
    ''' </summary>
    Public Function ProtectedString(ByVal strSrc As String) As String
        'strSrc を暗号化して、Base64で表された文字列にする

        '文字列を暗号化
        Try
            'バイト型配列に変換
            Dim srcData As Byte() = System.Text.Encoding.UTF8.GetBytes(strSrc)
            'バイト型配列に変換
            Dim entropyData As Byte() = System.Text.Encoding.UTF8.GetBytes("GARDENIA")

            'Base64で表す
            Return System.Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(srcData, _
                entropyData, System.Security.Cryptography.DataProtectionScope.CurrentUser))

        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reverses ProtectedString, and the entropy must match exactly; bad Base64, data protected by
    ''' another user or different entropy all end in an empty string.
    ''' </summary>
    Public Function UnProtectedString(ByVal strSrc As String) As String

        '文字列の復号化
        Try
            'strSrc は Base64で表された暗号化されている文字列を復号化
            Dim encData As Byte() = System.Convert.FromBase64String(strSrc)
            Dim entropyData As Byte() = System.Text.Encoding.UTF8.GetBytes("GARDENIA")

            '復号化
            Dim decryptedData As Byte() = System.Security.Cryptography.ProtectedData.Unprotect(encData, _
                entropyData, System.Security.Cryptography.DataProtectionScope.CurrentUser)

            Return System.Text.Encoding.UTF8.GetString(decryptedData)

        Catch ex As System.Exception
            Return ""
        End Try
    End Function


    ' ---
    ' --- md5ハッシュ取得
    ' --- 
    Public Function getMd5Hash(ByVal input As String) As String Implements IGardeniaLicense.getMd5Hash

        ' The input is hashed as bytes of Encoding.Default, whose code page depends on the machine
        ' and the runtime, not as UTF-8 or Shift_JIS.
        Dim hash As Byte() = MD5.Create().ComputeHash(System.Text.Encoding.Default.GetBytes(input))

        Dim sBuilder As New StringBuilder
        Dim i As Integer

        ' Each byte becomes two lowercase hex digits, giving 32 characters for the 16-byte digest.
        For i = 0 To hash.Length - 1
            sBuilder.Append(hash(i).ToString("x2"))
        Next i

        Return sBuilder.ToString()

    End Function

    ''' <summary>
    ''' Percent-encodes the bytes of value in the given encoding: ASCII letters, digits and - . _ ~
    ''' are kept, and every other byte becomes %XX in uppercase hex, so a space becomes %20 and not
    ''' +. For example, "a b" gives "a%20b", and a two-byte Shift_JIS character gives two %XX
    ''' groups; Nothing gives an empty string.
    ''' </summary>
    Private Shared Function FormEncode(ByVal value As String, ByVal enc As Encoding) As String
        If value Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each b As Byte In enc.GetBytes(value)
            If (b >= &H30 AndAlso b <= &H39) OrElse (b >= &H41 AndAlso b <= &H5A) OrElse _
               (b >= &H61 AndAlso b <= &H7A) OrElse b = &H2D OrElse b = &H2E OrElse b = &H5F OrElse b = &H7E Then
                sb.Append(ChrW(b))
            Else
                sb.Append("%"c).Append(b.ToString("X2"))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Creates or opens the key under HKEY_CURRENT_USER and writes a string value. With no As
    ''' clause the function returns an Object holding True, or False if any step throws.
    ''' </summary>
    Public Function SetRegValue(ByVal strSubKey As String, _
            ByVal strName As String, ByVal strValue As String)

        Try
            Dim createdKey As RegistryKey = _
                Registry.CurrentUser.CreateSubKey(strSubKey)
            createdKey.SetValue(strName, strValue)
            'レジストリキーを閉じる
            createdKey.Close()

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the value under HKEY_CURRENT_USER. A missing key makes OpenSubKey return Nothing, the
    ''' next call throws, and the catch returns an empty string. A missing value under an existing
    ''' key returns Nothing, which VB string comparison treats as equal to an empty string.
    ''' </summary>
    Public Function GetRegValue(ByVal strSubKey As String, _
            ByVal strName As String) As String

        Try
            Dim openedKey As RegistryKey = _
                Registry.CurrentUser.OpenSubKey(strSubKey)
            Dim o As Object = openedKey.GetValue(strName)
            openedKey.Close()

            Return o

        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class
