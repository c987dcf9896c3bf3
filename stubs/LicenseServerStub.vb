' Stand-in for the licence server (https://license-server.example/license) and the connection
' check (http://connection-check.example/check), which cannot be reached here. It is an HTTP proxy
' on 127.0.0.1 that answers every request itself: a CONNECT is served over TLS with the
' certificate for license-server.example, a plain absolute-URL POST directly. Being a licence
' server's stand-in, it always refuses: every answer is status 2 (a paused licence).
' Usage: mono LicenseServerStub.exe [port] [certificate.pfx]
Module LicenseServerStub
    Private ReadOnly enc As Encoding = Encoding.GetEncoding("shift_jis")

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 18080)
        Dim cert As New X509Certificate2(If(args.Length > 1, args(1), "license-server.pfx"), "")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("licence server stand-in on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client, cert))
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient, ByVal cert As X509Certificate2)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head As String = ReadHead(stream)
                If head = "" Then Return
                If head.StartsWith("CONNECT ") Then
                    Send(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(cert, False, Security.Authentication.SslProtocols.Tls12, False)
                    stream = tls
                    head = ReadHead(stream)
                End If
                If head.IndexOf("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                End If
                Dim length As Integer = 0
                For Each line As String In head.Split(New String() {vbCrLf}, StringSplitOptions.None)
                    If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15))
                Next
                Dim body(length - 1) As Byte
                Dim got As Integer = 0
                Do While got < length
                    Dim n As Integer = stream.Read(body, got, length - got)
                    If n = 0 Then Exit Do
                    got += n
                Loop
                Dim answer() As Byte = enc.GetBytes(Refuse(Encoding.ASCII.GetString(body)))
                Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=shift_jis" & vbCrLf &
                     "Content-Length: " & answer.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(answer, 0, answer.Length)
                stream.Flush()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Status 2 and a message naming what the form held; a form with login_pcno gets the PC
    ''' number it sent back on a line of its own, as login1 and login2 read it.
    ''' </summary>
    Private Function Refuse(ByVal form As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each pair As String In form.Split("&"c)
            Dim kv() As String = pair.Split(New Char() {"="c}, 2)
            fields(kv(0)) = If(kv.Length > 1, Web.HttpUtility.UrlDecode(kv(1), enc), "")
        Next
        Dim named As New List(Of String)
        For Each name As String In {"prog_no", "id", "word", "login_id", "name"}
            If fields.ContainsKey(name) Then named.Add(name & "=" & fields(name))
        Next
        Dim message As String = "ライセンスは一時停止中です (stand-in): " & String.Join(", ", named)
        If fields.ContainsKey("login_pcno") Then Return "2" & vbLf & fields("login_pcno") & vbLf & message
        Return "2" & vbLf & message
    End Function

    Private Function ReadHead(ByVal stream As Stream) As String
        Dim head As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Add(CByte(b))
        Loop Until head.Count >= 4 AndAlso Encoding.ASCII.GetString(head.ToArray(), head.Count - 4, 4) = vbCrLf & vbCrLf
        Return Encoding.ASCII.GetString(head.ToArray())
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
