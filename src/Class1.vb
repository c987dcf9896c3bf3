Namespace ClassLibrary3
    ''' <summary>
    ''' Mode 2 of the PROXY registry value: the proxy comes from this user's system settings.
    ''' </summary>
    Public Class Class1

        ''' <summary>
        ''' Reads Internet Settings. When ProxyEnable is 1, ProxyServer holds host:port, optionally
        ''' preceded by user:password@. Otherwise the four values are left as they are.
        ''' </summary>
        Public Shared Sub FuncProxy(ByRef ProxyServerName As String, ByRef ProxyPortNo As String, ByRef ProxyUser As String, ByRef ProxyPass As String)
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings")
            If key Is Nothing Then Return
            Dim enable As Object = key.GetValue("ProxyEnable", 0)
            Dim server As String = key.GetValue("ProxyServer", "")
            key.Close()
            If enable <> 1 OrElse server = "" Then Return

            Dim at As Integer = server.LastIndexOf("@"c)
            If at >= 0 Then
                Dim account() As String = server.Substring(0, at).Split(New Char() {":"c}, 2)
                ProxyUser = account(0)
                ProxyPass = If(account.Length > 1, account(1), "")
                server = server.Substring(at + 1)
            End If
            Dim colon As Integer = server.LastIndexOf(":"c)
            If colon >= 0 Then
                ProxyServerName = server.Substring(0, colon)
                ProxyPortNo = server.Substring(colon + 1)
            Else
                ProxyServerName = server
            End If
        End Sub

    End Class
End Namespace
