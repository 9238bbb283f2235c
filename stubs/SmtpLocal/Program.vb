' Stand-in for the mail server the mail jobs (mandarcorreo, mandarcorreooRDENT, mandarcorreoSolicitud,
' MandarCorreoOrdenCompra) send through: SMTP on 127.0.0.1 with STARTTLS and AUTH PLAIN/LOGIN; each message
' received is saved whole as a .eml file in the folder given.
' Usage: mono SmtpLocal.exe <folder> <user> <password> <cert.pfx> <pfx password> [port, default 587]
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module Program
    Private carpeta As String
    Private usuario As String
    Private contrasena As String
    Private certificado As X509Certificate2
    ' Latin-1 maps each byte to one char, so the message is saved byte for byte.
    Private ReadOnly latin1 As Encoding = Encoding.GetEncoding(28591)

    Function Main(args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("Usage: SmtpLocal.exe <folder> <user> <password> <cert.pfx> <pfx password> [port]")
            Return 1
        End If
        carpeta = args(0)
        usuario = args(1)
        contrasena = args(2)
        certificado = New X509Certificate2(args(3), args(4))
        Dim puerto As Integer = If(args.Length > 5, CInt(args(5)), 587)
        Directory.CreateDirectory(carpeta)
        Dim listener As New TcpListener(IPAddress.Loopback, puerto)
        listener.Start()
        Console.WriteLine("SmtpLocal listening on 127.0.0.1:" & puerto)
        Do
            Dim cliente As TcpClient = listener.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente))
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Function

    Private Sub Atender(cliente As TcpClient)
        Try
            Sesion(cliente)
        Catch ex As Exception
            Console.Error.WriteLine("SmtpLocal: " & ex.Message)
        Finally
            cliente.Close()
        End Try
    End Sub

    Private Sub Sesion(cliente As TcpClient)
        Dim flujo As Stream = cliente.GetStream()
        Dim lector As New StreamReader(flujo, latin1)
        Dim escritor As New StreamWriter(flujo, latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim tls As Boolean = False
        Dim autenticado As Boolean = False
        Dim remitente As String = Nothing
        Dim destinos As New List(Of String)
        escritor.WriteLine("220 localhost SmtpLocal ready")
        Do
            ' Sessions have no idle timeout, so a client that stops sending keeps its thread
            ' waiting here indefinitely, whereas standard SMTP servers close such sessions after a
            ' few minutes.
            Dim linea As String = lector.ReadLine()
            If linea Is Nothing Then Return
            Dim verbo As String = linea.Split(" "c)(0).ToUpperInvariant()
            Dim resto As String = linea.Substring(verbo.Length).Trim()
            Select Case verbo
                Case "EHLO"
                    escritor.WriteLine("250-localhost")
                    escritor.WriteLine(If(tls, "250-AUTH PLAIN LOGIN", "250-STARTTLS"))
                    escritor.WriteLine("250 8BITMIME")
                Case "HELO"
                    escritor.WriteLine("250 localhost")
                Case "STARTTLS"
                    If tls Then
                        escritor.WriteLine("503 5.5.1 TLS already active")
                        Continue Do
                    End If
                    escritor.WriteLine("220 2.0.0 Ready to start TLS")
                    Dim ssl As New SslStream(flujo, False)
                    ssl.AuthenticateAsServer(certificado, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                    flujo = ssl
                    lector = New StreamReader(flujo, latin1)
                    escritor = New StreamWriter(flujo, latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
                    tls = True
                    autenticado = False
                    remitente = Nothing
                    destinos.Clear()
                Case "AUTH"
                    If Not tls Then
                        escritor.WriteLine("530 5.7.0 Must issue a STARTTLS command first")
                    ElseIf autenticado Then
                        escritor.WriteLine("503 5.5.1 Already authenticated")
                    Else
                        autenticado = Autenticar(resto, lector, escritor)
                        escritor.WriteLine(If(autenticado, "235 2.7.0 Authentication successful", "535 5.7.8 Authentication credentials invalid"))
                    End If
                Case "MAIL"
                    If Not autenticado Then
                        escritor.WriteLine("530 5.7.0 Authentication required")
                    Else
                        remitente = resto
                        destinos.Clear()
                        escritor.WriteLine("250 2.1.0 OK")
                    End If
                Case "RCPT"
                    If remitente Is Nothing Then
                        escritor.WriteLine("503 5.5.1 Need MAIL command")
                    Else
                        destinos.Add(resto)
                        escritor.WriteLine("250 2.1.5 OK")
                    End If
                Case "DATA"
                    If destinos.Count = 0 Then
                        escritor.WriteLine("503 5.5.1 Need RCPT command")
                        Continue Do
                    End If
                    escritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim mensaje As New StringBuilder()
                    Do
                        Dim l As String = lector.ReadLine()
                        If l Is Nothing Then Return
                        If l = "." Then Exit Do
                        If l.StartsWith(".") Then l = l.Substring(1)
                        mensaje.Append(l).Append(vbCrLf)
                    Loop
                    Dim archivo As String = Path.Combine(carpeta, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N") & ".eml")
                    ' Unlike a real SMTP server, which adds Received and Return-Path trace headers
                    ' and delivers to each RCPT address, this writes only the DATA text as sent,
                    ' after dot-unstuffing. The envelope sender and recipients, Bcc recipients
                    ' included, are therefore recorded nowhere.
                    File.WriteAllText(archivo, mensaje.ToString(), latin1)
                    remitente = Nothing
                    destinos.Clear()
                    escritor.WriteLine("250 2.0.0 OK queued")
                Case "RSET"
                    remitente = Nothing
                    destinos.Clear()
                    escritor.WriteLine("250 2.0.0 OK")
                Case "NOOP"
                    escritor.WriteLine("250 2.0.0 OK")
                Case "QUIT"
                    escritor.WriteLine("221 2.0.0 Bye")
                    Return
                Case Else
                    escritor.WriteLine("502 5.5.2 Command not implemented")
            End Select
        Loop
    End Sub

    ' AUTH PLAIN [initial] or AUTH LOGIN [initial user]; True when user and password match.
    Private Function Autenticar(argumento As String, lector As StreamReader, escritor As StreamWriter) As Boolean
        Dim partes As String() = argumento.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If partes.Length = 0 Then Return False
        Try
            Select Case partes(0).ToUpperInvariant()
                Case "PLAIN"
                    Dim datos As String = If(partes.Length > 1, partes(1), Pedir("", lector, escritor))
                    Dim campos As String() = Decodificar(datos).Split(ChrW(0))
                    Return campos.Length = 3 AndAlso campos(1) = usuario AndAlso campos(2) = contrasena
                Case "LOGIN"
                    Dim u As String = Decodificar(If(partes.Length > 1, partes(1), Pedir("VXNlcm5hbWU6", lector, escritor)))
                    Dim p As String = Decodificar(Pedir("UGFzc3dvcmQ6", lector, escritor))
                    Return u = usuario AndAlso p = contrasena
            End Select
        Catch ex As FormatException
        End Try
        Return False
    End Function

    Private Function Pedir(reto As String, lector As StreamReader, escritor As StreamWriter) As String
        escritor.WriteLine("334 " & reto)
        Return lector.ReadLine()
    End Function

    Private Function Decodificar(b64 As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(b64.Trim()))
    End Function
End Module
