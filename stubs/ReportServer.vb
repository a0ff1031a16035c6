Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>
''' STAND-IN, not the real report server. The program posts feedback and error reports to
''' https://reports.example/Feedback.ashx and BugReport.ashx, which can't be had here. This listens on
''' 127.0.0.1:PORT as the HTTP proxy the program is pointed at (http_proxy=http://127.0.0.1:PORT).
''' An https request arrives as CONNECT host:443; the stand-in then speaks TLS itself, with
''' Certificate, a self-signed certificate for reports.example that openssl makes at the start (the
''' program must trust it), and reads the request inside. A plain http request arrives with its
''' absolute URL. It takes each posted form whatever the URL, prints its fields, keeps them in
''' Received, and answers Reply ("200 OK") with status 200.
''' </summary>
Public Module ReportServer

    ''' <summary>
    ''' One request: its method and URL as sent, and the form's fields in the order posted.
    ''' </summary>
    Public NotInheritable Class Report
        Public Method As String
        Public Url As String
        Public ReadOnly Fields As New List(Of KeyValuePair(Of String, String))
    End Class

    ''' <summary>
    ''' Every request taken so far, oldest first. Lock it while reading.
    ''' </summary>
    Public ReadOnly Received As New List(Of Report)

    ''' <summary>
    ''' The reply's text.
    ''' </summary>
    Public Reply As String = "200 OK"

    ''' <summary>
    ''' The certificate the stand-in shows for reports.example, with its private key; Start makes it.
    ''' </summary>
    Public Certificate As X509Certificate2

    ''' <summary>
    ''' Serves on 127.0.0.1:Port until the process is ended.
    ''' </summary>
    Public Sub Run(ByVal Port As Integer)
        Dim Listener As TcpListener = Start(Port)
        Console.WriteLine("report server (stand-in) on 127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        File.WriteAllText("report-server.pem", "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(Certificate.Export(X509ContentType.Cert), Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        Console.WriteLine("its certificate: report-server.pem (trust it with: cert-sync --user report-server.pem)")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1:Port (0 takes a free port) and serves on a background thread until the
    ''' listener is stopped.
    ''' </summary>
    Public Function Start(ByVal Port As Integer) As TcpListener
        If Certificate Is Nothing Then Certificate = MakeCertificate()
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim T As New Thread(Sub() Serve(Listener)) With {.IsBackground = True, .Name = "ReportServer"}
        T.Start()
        Return Listener
    End Function

    Private Sub Serve(ByVal Listener As TcpListener)
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch ex As SocketException
                Return
            Catch ex As ObjectDisposedException
                Return
            Catch ex As InvalidOperationException
                Return
            End Try
            Using Client
                Try
                    Answer(Client.GetStream(), "")
                Catch ex As IOException
                    Console.Error.WriteLine("report server: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Reads one request and answers it. A form-urlencoded body is plain ASCII, so one character is
    ''' one byte and the reader can take Content-Length characters. Prefix goes before the URL of a
    ''' request inside a tunnel, which names only its path.
    ''' </summary>
    Private Sub Answer(ByVal Stream As Stream, ByVal Prefix As String)
        Stream.ReadTimeout = 30000
        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
        Dim RequestLine As String = Reader.ReadLine()
        If String.IsNullOrEmpty(RequestLine) Then Return
        Dim Parts As String() = RequestLine.Split(" "c)
        Dim Got As New Report With {.Method = Parts(0), .Url = Prefix & If(Parts.Length > 1, Parts(1), "")}

        Dim Length As Integer = 0
        Dim Expect100 As Boolean = False
        Do
            Dim Line As String = Reader.ReadLine()
            If String.IsNullOrEmpty(Line) Then Exit Do
            Dim i As Integer = Line.IndexOf(":"c)
            If i < 0 Then Continue Do
            Dim Name As String = Line.Substring(0, i).Trim().ToLowerInvariant()
            Dim Value As String = Line.Substring(i + 1).Trim()
            If Name = "content-length" Then Length = CInt(Value)
            If Name = "expect" AndAlso Value.ToLowerInvariant() = "100-continue" Then Expect100 = True
        Loop

        If Got.Method = "CONNECT" Then
            ' The client asks nothing more until the tunnel is open, so the reader holds no TLS bytes.
            Send(Stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
            Using Tls As New SslStream(Stream)
                Tls.AuthenticateAsServer(Certificate)
                Answer(Tls, "https://" & Got.Url.Replace(":443", ""))
            End Using
            Return
        End If

        If Expect100 Then Send(Stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim Body(Length - 1) As Char
        Dim Done As Integer = 0
        While Done < Length
            Dim n As Integer = Reader.Read(Body, Done, Length - Done)
            If n <= 0 Then Exit While
            Done += n
        End While

        For Each Pair As String In New String(Body, 0, Done).Split("&"c)
            If Pair.Length = 0 Then Continue For
            Dim i As Integer = Pair.IndexOf("="c)
            Dim Key As String = If(i < 0, Pair, Pair.Substring(0, i))
            Dim Value As String = If(i < 0, "", Pair.Substring(i + 1))
            Got.Fields.Add(New KeyValuePair(Of String, String)(WebUtility.UrlDecode(Key), WebUtility.UrlDecode(Value)))
        Next

        SyncLock Received
            Received.Add(Got)
        End SyncLock
        Dim Out As New StringBuilder
        Out.AppendLine(Got.Method & " " & Got.Url)
        For Each Field As KeyValuePair(Of String, String) In Got.Fields
            ' Lines after a value's first are indented under it.
            Out.AppendLine("  " & Field.Key & ": " & Field.Value.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine & New String(" "c, Field.Key.Length + 4)))
        Next
        Console.Write(Out.ToString())

        Dim Text As Byte() = Encoding.UTF8.GetBytes(Reply)
        Send(Stream, "HTTP/1.1 200 OK" & vbCrLf &
                     "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                     "Content-Length: " & Text.Length & vbCrLf &
                     "Connection: close" & vbCrLf & vbCrLf)
        Stream.Write(Text, 0, Text.Length)
    End Sub

    Private Sub Send(ByVal Stream As Stream, ByVal Text As String)
        Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Text)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' A new key and self-signed certificate for reports.example, made by openssl in a folder of
    ''' its own and read back as PKCS#12 (in algorithms that Mono reads).
    ''' </summary>
    Private Function MakeCertificate() As X509Certificate2
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "report-server-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Try
            OpenSsl(Folder, "req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=reports.example -addext subjectAltName=DNS:reports.example -keyout key.pem -out cert.pem")
            OpenSsl(Folder, "pkcs12 -export -inkey key.pem -in cert.pem -out cert.pfx -passout pass:stand-in -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
            Return New X509Certificate2(Path.Combine(Folder, "cert.pfx"), "stand-in", X509KeyStorageFlags.Exportable)
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Function

    Private Sub OpenSsl(ByVal Folder As String, ByVal Arguments As String)
        Dim Info As New ProcessStartInfo("openssl", Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardError = True}
        Using Proc As Process = Process.Start(Info)
            Dim Errors As String = Proc.StandardError.ReadToEnd()
            Proc.WaitForExit()
            If Proc.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & Arguments & ": " & Errors)
        End Using
    End Sub

End Module
