' Stand-in for the Miridor web service and its download site: one HTTP server on 127.0.0.1.
' As the SOAP 1.1 service it takes GetInfoUser, keeps each call's arguments in CALLS/NNNN.xml and
' answers with the text of the COMMANDS file (SQL separated by GO), empty when there is none; the
' commands come from the run, as a server that commands other machines would send them. As the
' download site it serves the files of DOWNLOADS by the request's path, for any host (a run sets
' http_proxy to it), over http or, through a CONNECT tunnel, over https with a self-signed
' certificate whose PEM it writes to CERTIFICATE, at a steady rate as over a network; a missing
' file is a 404.
' Usage: WebService PORT CALLS COMMANDS DOWNLOADS CERTIFICATE
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Module Program
    Private calls, commands, downloads As String
    Private site As X509Certificate2
    Private callCount As Integer
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly Service As XNamespace = "http://tempuri.org/"

    Sub Main(args As String())
        calls = args(1) : commands = args(2) : downloads = Path.GetFullPath(args(3))
        Directory.CreateDirectory(calls)
        site = SiteCertificate(args(4))
        Listen(CInt(args(0)), "Web stand-in", AddressOf Serve)
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using stream As NetworkStream = client.GetStream()
                Answer(stream)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    Private Sub Answer(stream As Stream)
        Dim head As String() = ReadHead(stream).Split(New String() {vbCrLf}, StringSplitOptions.None)
        If head(0) = String.Empty Then Return
        Dim request As String() = head(0).Split(" "c)
        If request(0) = "CONNECT" Then
            ' https through the proxy: the tunnel carries TLS with the site certificate
            Write(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
            Using tls As New SslStream(stream)
                tls.AuthenticateAsServer(site)
                Answer(tls)
            End Using
            Return
        End If
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In head.Skip(1).Where(Function(l) l.Contains(":"))
            headers(line.Substring(0, line.IndexOf(":"c)).Trim()) = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Next
        Dim target As String = request(1)
        If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then target = New Uri(target).PathAndQuery
        target = Uri.UnescapeDataString(target.Split("?"c)(0))
        If request(0) = "POST" Then
            If headers.GetValueOrDefault("Expect", "").Equals("100-continue", StringComparison.OrdinalIgnoreCase) Then
                Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If
            Dim body(CInt(headers("Content-Length")) - 1) As Byte
            stream.ReadExactly(body)
            GetInfoUser(stream, body)
        Else
            Download(stream, target)
        End If
    End Sub

    ' A self-signed certificate for the download sites' hosts, made at each start; its PEM file is
    ' what a run adds to Mono's trusted certificates.
    Private Function SiteCertificate(pemFile As String) As X509Certificate2
        Dim request As New CertificateRequest("CN=miridor.example", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Dim names As New SubjectAlternativeNameBuilder()
        names.AddDnsName("download.miridor.example")
        names.AddDnsName("ws.miridor.example")
        request.CertificateExtensions.Add(names.Build())
        Dim certificate As X509Certificate2 = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30))
        File.WriteAllText(pemFile, certificate.ExportCertificatePem())
        Return certificate
    End Function

    Private Function ReadHead(stream As Stream) As String
        Dim head As New StringBuilder()
        Do
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Exit Do
            head.Append(ChrW(value))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString()
    End Function

    Private Sub Write(stream As Stream, text As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Sub Head(stream As Stream, status As String, contentType As String, length As Long)
        Write(stream, String.Format("HTTP/1.1 {0}{3}Content-Type: {1}{3}Content-Length: {2}{3}Connection: close{3}{3}", status, contentType, length, vbCrLf))
    End Sub

    Private Sub Respond(stream As Stream, status As String, contentType As String, body As Byte())
        Head(stream, status, contentType, body.Length)
        stream.Write(body, 0, body.Length)
    End Sub

    Private Sub GetInfoUser(stream As Stream, body As Byte())
        Dim arguments As XElement = XDocument.Load(New MemoryStream(body)).Descendants(Service + "GetInfoUser").FirstOrDefault()
        If arguments Is Nothing Then
            Respond(stream, "400 Bad Request", "text/plain", Encoding.UTF8.GetBytes("Only GetInfoUser is served."))
            Return
        End If
        arguments.Save(Path.Combine(calls, String.Format("{0:0000}.xml", Interlocked.Increment(callCount))))
        Dim answer As String = If(File.Exists(commands), File.ReadAllText(commands), String.Empty)
        Dim envelope As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
            New XElement(Soap + "Body", New XElement(Service + "GetInfoUserResponse", New XElement(Service + "GetInfoUserResult", answer))))
        Respond(stream, "200 OK", "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting)))
    End Sub

    Private Sub Download(stream As Stream, target As String)
        Dim filename As String = Path.GetFullPath(Path.Combine(downloads, target.TrimStart("/"c)))
        If Not filename.StartsWith(downloads & Path.DirectorySeparatorChar) OrElse Not File.Exists(filename) Then
            Respond(stream, "404 Not Found", "text/plain", Encoding.UTF8.GetBytes("Not found: " & target))
            Return
        End If
        Using file As FileStream = IO.File.OpenRead(filename)
            Head(stream, "200 OK", "application/octet-stream", file.Length)
            Dim buffer(16383) As Byte
            Dim read As Integer = file.Read(buffer, 0, buffer.Length)
            While read > 0
                stream.Write(buffer, 0, read)
                Thread.Sleep(10)
                read = file.Read(buffer, 0, buffer.Length)
            End While
        End Using
    End Sub
End Module
