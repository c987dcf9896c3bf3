<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The licence jobs against the stand-in in stubs/, which the test command starts and names in
''' http_proxy. The stand-in refuses every request with status 2 and a message naming its form.
''' </summary>
Public Class ServerJobTests
    Implements IDisposable
    ''' <summary>
    ''' Example.vb stores the protected PROXY value under this key.
    ''' </summary>
    Private Const AppKey As String = "Software\GARDENIA Applications\ElviNix"
    Private Const InternetSettings As String = "Software\Microsoft\Windows\CurrentVersion\Internet Settings"
    Private ReadOnly client As New ElviNix.GardeniaLicenseClient
    Private ReadOnly standIn As New Uri(Environment.GetEnvironmentVariable("http_proxy"))

    ''' <summary>
    ''' xUnit disposes the instance after each test, so the next test starts with the system proxy
    ''' restored and both keys gone; False stops a missing key from throwing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
        Registry.CurrentUser.DeleteSubKeyTree(AppKey, False)
        Registry.CurrentUser.DeleteSubKeyTree(InternetSettings, False)
    End Sub

    Private Sub NothingListens()
        ' Nothing should listen on loopback port 1, so requests through this default proxy fail to
        ' connect unless something else routes them.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1/")
    End Sub

    <Fact>
    Public Sub LoginJobsAreRefusedWithTheStandInsMessage()
        Dim pcno As String = "0005"
        Dim jobs As New Dictionary(Of String, Func(Of Integer)) From {
            {"login", Function() client.login(12, "APP", "SER-1", "user", "pass", "佐藤 花子", 1)},
            {"login1", Function() client.login1(12, "APP", "SER-1", "user", "pass", "佐藤 花子", pcno, 1)},
            {"login2", Function() client.login2(12, "APP", "SER-1", "user", "pass", "佐藤 花子", pcno, 1)},
            {"logout", Function() client.logout(12, "APP", "SER-1", "user", "pass", "佐藤 花子")},
            {"check", Function() client.LCheck(12, "APP", "SER-1", "user", "pass", "佐藤 花子")}}
        For Each job In jobs
            Dim result As Integer
            ' Answer takes an Action, so the result comes out through the closure while the timer
            ' closes the box.
            Dim boxes = MessageBoxes.Answer(Sub() result = job.Value.Invoke())
            Assert.Equal(-1, result)
            Assert.Equal("ライセンスは一時停止中です (stand-in): prog_no=" & job.Key & ", id=12, word=SER-1, login_id=user, name=佐藤 花子", boxes.Texts.Single())
            ' Only the login jobs have SplashScreen1 visible beside the box, and it must be closed
            ' once the job returns.
            Assert.Equal(job.Key.StartsWith("login"), boxes.FormsBeside.Contains("SplashScreen1"))
            Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) f.Name = "SplashScreen1")
        Next
        Assert.Equal("0005", pcno)
    End Sub

    <Fact>
    Public Sub FailedConnectionMapsPerJob()
        NothingListens()
        Dim pcno As String = "0005"
        Dim result As Integer
        ' The same failed connection gives -99 for login and login1 but -1 for logout.
        Dim boxes = MessageBoxes.Answer(Sub() result = client.login(12, "APP", "SER-1", "user", "pass", "taro", 0))
        Assert.Equal(-99, result)
        Assert.StartsWith("ライセンスサーバーに接続できませんでした.", boxes.Texts.Single())
        MessageBoxes.Answer(Sub() result = client.login1(12, "APP", "SER-1", "user", "pass", "taro", pcno, 0))
        Assert.Equal(-99, result)
        MessageBoxes.Answer(Sub() result = client.logout(12, "APP", "SER-1", "user", "pass", "taro"))
        Assert.Equal(-1, result)
    End Sub

    <Fact>
    Public Sub LicenceQueriesReadTheRefusal()
        ' The sentinels show that a refusal empties both date strings and leaves modeFlag at 7;
        ' this call is not wrapped in Answer, so a message box would block it.
        Dim limDate As String = "x", nowDate As String = "x", modeFlag As Integer = 7
        Assert.False(client.CheckDateLimit(12, "APP", "SER-1", "user", "pass", "taro", limDate, nowDate, modeFlag))
        Assert.Equal({"", "", "7"}, {limDate, nowDate, CStr(modeFlag)})

        Dim diff As Long = 5, nowTime As String = "", ok As Boolean = True
        ' This call does show a box, whose form says prog_no=time, and diff goes from 5 to 0.
        Dim boxes = MessageBoxes.Answer(Sub() ok = client.CheckTimeDifference(12, "APP", "SER-1", "user", "pass", "taro", diff, nowTime, modeFlag))
        Assert.False(ok)
        Assert.Equal(0L, diff)
        Assert.Contains("prog_no=time", boxes.Texts.Single())

        ' Under the same status 2, IsLocked answers True and Avoid answers False.
        Assert.True(client.IsLocked(12, "APP", "SER-1", "user", "pass", "taro"))
        Assert.False(client.Avoid(12, "APP", "SER-1", "user", "pass", "taro"))
    End Sub

    <Fact>
    Public Sub CheckNetReturnsTheStandInsAnswer()
        For Each mode As Integer In {1, 2, 3}
            Dim retMsg As String = Nothing
            Assert.Equal(2, client.Check_Net(mode, retMsg))
            Assert.Equal("ライセンスは一時停止中です (stand-in): prog_no=test", retMsg)
        Next
        NothingListens()
        ' An unreachable proxy gives 101, and Nothing is accepted for retMsg.
        Assert.Equal(101, client.Check_Net(1, Nothing))
    End Sub

    <Fact>
    Public Sub ProxyValueRoutesTheRequest()
        NothingListens()
        client.SetRegValue(AppKey, "PROXY", client.ProtectedString("1※1※127.0.0.1※" & standIn.Port & "※user※pass"))
        Assert.True(client.IsLocked(12, "APP", "SER-1", "user", "pass", "taro"))

        Dim settings As RegistryKey = Registry.CurrentUser.CreateSubKey(InternetSettings)
        settings.SetValue("ProxyEnable", 1)
        settings.SetValue("ProxyServer", "127.0.0.1:" & standIn.Port)
        settings.Close()
        client.SetRegValue(AppKey, "PROXY", client.ProtectedString("2"))
        Assert.True(client.IsLocked(12, "APP", "SER-1", "user", "pass", "taro"))

        WebRequest.DefaultWebProxy = New WebProxy(standIn)
        client.SetRegValue(AppKey, "PROXY", client.ProtectedString("0※0※127.0.0.1※1※※"))
        ' The stored host has port 1, so True means mode 0 ignored it and used the default proxy
        ' set just above.
        Assert.True(client.IsLocked(12, "APP", "SER-1", "user", "pass", "taro"))
    End Sub
End Class
