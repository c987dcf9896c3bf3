''' <summary>
''' The jobs that need no server: hashing, DPAPI strings, registry values, adapters and FuncProxy.
''' </summary>
Public Class LocalJobTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test gets its own client.
    ''' </summary>
    Private ReadOnly client As New ElviNix.GardeniaLicenseClient

    <Fact>
    Public Sub Md5HashIsLowercaseHex()
        ' The expected value is the MD5 digest of "abc" written as 32 lowercase hex digits, so a
        ' change of case or an added separator fails here.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", client.getMd5Hash("abc"))
    End Sub

    <Fact>
    Public Sub ProtectedStringRoundTripsAndRejectsNonBase64()
        ' The plaintext has the shape of a PROXY value, six fields joined by ※ with user and
        ' password empty.
        Dim secret As String = client.ProtectedString("1※0※proxy.local※8080※※")
        Assert.NotEqual("", secret)
        Assert.Equal("1※0※proxy.local※8080※※", client.UnProtectedString(secret))
        ' Text that is not Base64 must come back as an empty string rather than throwing.
        Assert.Equal("", client.UnProtectedString("not base64!"))
    End Sub

    <Fact>
    Public Sub RegistryValueRoundTripsAndMissingKeyGivesEmpty()
        Assert.True(client.SetRegValue("Software\ElviNix Tests", "PCNO", "0007"))
        Assert.Equal("0007", client.GetRegValue("Software\ElviNix Tests", "PCNO"))
        ' Deleting the key before the second read makes it test a missing key, not a missing
        ' value.
        Registry.CurrentUser.DeleteSubKeyTree("Software\ElviNix Tests")
        Assert.Equal("", client.GetRegValue("Software\ElviNix Tests", "PCNO"))
    End Sub

    <Fact>
    Public Sub GetNicCountsEthernetAndWirelessAdapters()
        ' Only Ethernet and Wireless80211 adapters count, and each MAC is
        ' PhysicalAddress.ToString, uppercase hex with no separators.
        Dim macs = NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse n.NetworkInterfaceType = NetworkInterfaceType.Wireless80211).
            Select(Function(n) n.GetPhysicalAddress().ToString()).ToList()
        Dim retMsg As String = Nothing, nicMsg As String = Nothing
        ' No such adapters means -1, not 0, and nicMsg joins the MACs with colons in enumeration
        ' order.
        Assert.Equal(If(macs.Count = 0, -1, macs.Count), client.Get_Nic(retMsg, nicMsg))
        Assert.Equal(String.Join(":", macs), nicMsg)
    End Sub

    <Fact>
    Public Sub FuncProxyReadsInternetSettings()
        Const settings As String = "Software\Microsoft\Windows\CurrentVersion\Internet Settings"
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(settings)
        Try
            key.SetValue("ProxyEnable", 1)
            ' LastIndexOf("@") leaves "taro:pa:ss", which Split with count 2 cuts into "taro" and
            ' "pa:ss"; "proxy.local:3128" then splits at its last colon.
            key.SetValue("ProxyServer", "taro:pa:ss@proxy.local:3128")
            Dim server As String = "", port As String = "", user As String = "", pass As String = ""
            ElviNix.ClassLibrary3.Class1.FuncProxy(server, port, user, pass)
            Assert.Equal({"proxy.local", "3128", "taro", "pa:ss"}, {server, port, user, pass})

            key.SetValue("ProxyEnable", 0)
            ' Only server is reset: with ProxyEnable 0 FuncProxy returns before assigning
            ' anything, so it stays "".
            server = ""
            ElviNix.ClassLibrary3.Class1.FuncProxy(server, port, user, pass)
            Assert.Equal("", server)
        Finally
            key.Close()
            Registry.CurrentUser.DeleteSubKeyTree(settings)
        End Try
    End Sub
End Class
