' Stand-in for the USPS Web Tools server, for tests and tries on a machine that can't reach it.
' It listens on 127.0.0.1 as the HTTP proxy that the library's proxy settings point at: a plain
' http request arrives with its whole URL, an https one as CONNECT, answered here as the server
' over TLS with the certificate that stubs/start.sh makes. WebToolsService answers the request.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module Program
    Private serverCertificate As X509Certificate2

    ' Arguments: the port (8931 by default) and the PKCS#12 file of the server certificate.
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8931)
        If args.Length > 1 Then serverCertificate = New X509Certificate2(args(1), "")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("USPS Web Tools stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim requestLine As String = ReadRequestLine(stream)
                If requestLine = "" Then Return
                If requestLine.StartsWith("CONNECT ") Then
                    Send(stream, Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf))
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(serverCertificate)
                    stream = tls
                    requestLine = ReadRequestLine(stream)
                End If
                Console.WriteLine(requestLine)
                Dim body As Byte() = Encoding.UTF8.GetBytes(WebToolsService.Answer(requestLine.Split(" "c)(1)))
                Send(stream, Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
                Send(stream, body)
                stream.Close()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub Send(stream As Stream, bytes As Byte())
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    ' Reads a request head up to its blank line and returns the first line.
    Private Function ReadRequestLine(stream As Stream) As String
        Dim head As New StringBuilder
        Do Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Exit Do
            head.Append(ChrW(value))
        Loop
        Return head.ToString().Split({vbCrLf}, StringSplitOptions.None)(0)
    End Function
End Module
