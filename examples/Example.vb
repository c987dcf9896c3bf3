' The calling program's part: creates GardeniaLicenseClient, calls the member named on the
' command line with the arguments given there, and prints the return value and every ByRef output.
'   login|logout|LCheck|IsLocked|Avoid ProgNO AppCode SerialNumber UserID UserPass UserName [MsgFlag]
'   login1|login2 ProgNO AppCode SerialNumber UserID UserPass UserName UserPcno MsgFlag
'   CheckDateLimit|CheckTimeDifference ProgNO AppCode SerialNumber UserID UserPass UserName
'   Get_Nic | Check_Net MODE | getMd5Hash TEXT
'   PROXY MODE AUTH HOST PORT USER PASS   (as the calling program's proxy settings store it)
Module Example
    Sub Main(ByVal a() As String)
        Dim client As New ElviNix.GardeniaLicenseClient
        Dim retMsg As String = "", nicMsg As String = "", text As String = "", modeFlag As Integer = 0
        Select Case a(0)
            Case "login"
                Console.WriteLine("returned: " & client.login(a(1), a(2), a(3), a(4), a(5), a(6), a(7)))
            Case "login1", "login2"
                Dim pcno As String = a(7)
                If a(0) = "login1" Then
                    Console.WriteLine("returned: " & client.login1(a(1), a(2), a(3), a(4), a(5), a(6), pcno, a(8)))
                Else
                    Console.WriteLine("returned: " & client.login2(a(1), a(2), a(3), a(4), a(5), a(6), pcno, a(8)))
                End If
                Console.WriteLine("UserPcno: " & pcno)
            Case "logout"
                Console.WriteLine("returned: " & client.logout(a(1), a(2), a(3), a(4), a(5), a(6)))
            Case "LCheck"
                Console.WriteLine("returned: " & client.LCheck(a(1), a(2), a(3), a(4), a(5), a(6)))
            Case "IsLocked"
                Console.WriteLine("returned: " & client.IsLocked(a(1), a(2), a(3), a(4), a(5), a(6)))
            Case "Avoid"
                Console.WriteLine("returned: " & client.Avoid(a(1), a(2), a(3), a(4), a(5), a(6)))
            Case "CheckDateLimit"
                Dim limDate As String = ""
                Console.WriteLine("returned: " & client.CheckDateLimit(a(1), a(2), a(3), a(4), a(5), a(6), limDate, text, modeFlag))
                Console.WriteLine("lim_date: " & limDate & vbLf & "now_date: " & text & vbLf & "ModeFlag: " & modeFlag)
            Case "CheckTimeDifference"
                Dim diff As Long = 0
                Console.WriteLine("returned: " & client.CheckTimeDifference(a(1), a(2), a(3), a(4), a(5), a(6), diff, text, modeFlag))
                Console.WriteLine("diff: " & diff & vbLf & "now_time: " & text & vbLf & "ModeFlag: " & modeFlag)
            Case "Get_Nic"
                Console.WriteLine("returned: " & client.Get_Nic(retMsg, nicMsg))
                Console.WriteLine("retMsg: " & retMsg & vbLf & "NicMsg: " & nicMsg)
            Case "Check_Net"
                Console.WriteLine("returned: " & client.Check_Net(a(1), retMsg))
                Console.WriteLine("retMsg: " & retMsg)
            Case "getMd5Hash"
                Console.WriteLine("returned: " & client.getMd5Hash(a(1)))
            Case "PROXY"
                text = client.ProtectedString(String.Join("※", a, 1, a.Length - 1))
                Console.WriteLine("returned: " & client.SetRegValue("Software\GARDENIA Applications\ElviNix", "PROXY", text))
        End Select
    End Sub
End Module
