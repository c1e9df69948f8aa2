' Stand-in for the UTM (the local transport module) and the EGAIS server behind it.
' The real module and server can't be had here: this console program answers the same HTTP calls
' on loopback (--port, 8080 by default), keeps its state in memory seeded from seed.xml beside it,
' and computes every reply from the request and the current state (see Egais.vb).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Reads --port and --seed from the arguments, each only when a value follows it, and otherwise
''' uses port 8080 and the seed.xml beside the program. It then blocks forever while UtmServer
''' accepts connections on a background thread. Each request is passed to the thread pool and
''' answered under a lock on the shared Egais object, so no two requests read or change that state
''' at the same time.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim port As Integer = 8080
        Dim seed As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml")
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--seed" Then seed = args(i + 1)
        Next
        Dim server As New UtmServer(seed, port)
        server.Start()
        Console.WriteLine("UTM stand-in: http://localhost:" & port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

''' <summary>
''' The transport side: the HTTP calls the client makes, handed to the EGAIS rules.
''' </summary>
Public Class UtmServer
    Public ReadOnly Egais As Egais
    Public Const Version As String = "4.2.0"
    Private ReadOnly listener As New HttpListener
    Private certificate As Byte()

    Public Sub New(seedFile As String, port As Integer)
        Egais = New Egais(seedFile)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Prefixes.Add("http://localhost:" & port & "/")
    End Sub

    Public Sub Start()
        certificate = MakeCertificate(Egais.OrgName, Egais.Inn)
        listener.Start()
        Dim loopThread As New Thread(AddressOf Listen) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Try
                Dim ctx = listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
            Catch ex As Exception
                Exit While
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim body As Byte() = Nothing
        Dim type As String = "text/xml; charset=utf-8"
        Dim status As Integer = 200
        Try
            SyncLock Egais
                If ctx.Request.HttpMethod = "POST" AndAlso path.StartsWith("/opt/in/") Then
                    body = Utf8(Egais.Accept(ReadMultipartFile(ctx.Request)))
                ElseIf path = "" Then
                    type = "text/html; charset=utf-8"
                    body = Utf8("<html><head><title>Универсальный транспортный модуль (стенд)</title></head><body><pre>Версия ПО: " & Version & "</pre></body></html>")
                ElseIf path = "/info/version" Then
                    type = "text/plain; charset=utf-8"
                    body = Utf8(Version)
                ElseIf path = "/diagnosis" Then
                    body = Utf8("<?xml version=""1.0"" encoding=""UTF-8""?><UTM><Version>" & Version & "</Version><CN>" & Egais.FsrarId & "</CN><RSA>OK</RSA></UTM>")
                ElseIf path = "/api/gost/orginfo" Then
                    type = "application/json; charset=utf-8"
                    body = Utf8("{""inn"":""" & Egais.Inn & """,""kpp"":""" & Egais.Kpp & """,""fsrarId"":""" & Egais.FsrarId & """}")
                ElseIf path = "/api/certificate/download/GOST" Then
                    type = "application/x-x509-ca-cert"
                    body = certificate
                ElseIf path = "/opt/out" Then
                    body = Utf8(Egais.OutList("http://" & ctx.Request.Headers("Host")))
                ElseIf path.StartsWith("/opt/out/") AndAlso Egais.OutDocument(path.Substring(9)) IsNot Nothing Then
                    If ctx.Request.HttpMethod = "DELETE" Then
                        Egais.DeleteOut(path.Substring(9))
                        body = Utf8("")
                    Else
                        body = Utf8(Egais.OutDocument(path.Substring(9)))
                    End If
                Else
                    status = 404
                    type = "text/plain; charset=utf-8"
                    body = Utf8("Нет такой страницы!")
                End If
            End SyncLock
        Catch ex As Exception
            status = 500
            type = "text/plain; charset=utf-8"
            body = Utf8(ex.Message)
        End Try
        Try
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = type
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    Private Shared Function Utf8(s As String) As Byte()
        Return New UTF8Encoding(False).GetBytes(s)
    End Function

    ''' <summary>
    ''' The contents of the multipart field xml_file, as curl -F sends it.
    ''' </summary>
    Private Shared Function ReadMultipartFile(req As HttpListenerRequest) As String
        Dim ms As New MemoryStream
        req.InputStream.CopyTo(ms)
        Dim text As String = Encoding.UTF8.GetString(ms.ToArray())
        Dim ct As String = If(req.ContentType, "")
        Dim b As Integer = ct.IndexOf("boundary=")
        If b < 0 Then Return text
        Dim boundary As String = "--" & ct.Substring(b + 9).Trim(""""c)
        For Each part As String In text.Split({boundary}, StringSplitOptions.None)
            Dim headEnd As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If headEnd > 0 AndAlso part.Substring(0, headEnd).Contains("name=""xml_file""") Then
                Dim content As String = part.Substring(headEnd + 4)
                If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
                Return content.TrimStart(ChrW(&HFEFF))
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A self-signed certificate whose subject holds the company name (CN) and the INN
    ''' (OID 1.2.643.3.131.1.1), made with openssl.
    ''' </summary>
    Private Shared Function MakeCertificate(name As String, inn As String) As Byte()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "utm-standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim psi As New ProcessStartInfo("openssl",
                "req -x509 -newkey rsa:2048 -nodes -days 3650 -utf8 -outform DER" &
                " -keyout """ & Path.Combine(dir, "key.pem") & """ -out """ & Path.Combine(dir, "cert.der") & """" &
                " -subj ""/CN=" & name & "/1.2.643.3.131.1.1=" & inn & """") With {
                .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
            Using p = Process.Start(psi)
                p.StandardError.ReadToEnd()
                p.WaitForExit()
            End Using
            Return File.ReadAllBytes(Path.Combine(dir, "cert.der"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Function
End Class
