' Tax authority (AT) web-service stand-in for transport documents: HTTPS on 127.0.0.1, port 701
' (test) and 401 (production), each requiring its client certificate. It decrypts the WS-Security
' credentials (Nonce with its RSA key, PKCS#1 v1.5; Password and Created with that AES-128 key,
' ECB, PKCS7), checks them, checks the document's main elements and answers as the service does:
' ReturnCode 0 and an ATDocCodeID it makes, a non-zero code for a document it refuses, and an
' HTTP 500 SOAP fault when the credentials fail.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Public Class ServicoAT

    Private ReadOnly m_Pasta As String, m_Nif As String, m_Utilizador As String, m_Senha As String
    Private ReadOnly m_Chave As RSA = RSA.Create()
    Private m_Servidor As X509Certificate2

    Sub New(Pasta As String, Nif As String, Utilizador As String, Senha As String)
        m_Pasta = Pasta
        m_Nif = Nif
        m_Utilizador = Utilizador
        m_Senha = Senha
    End Sub

    ''' <summary>Serves both ports until the process ends; certificates and keys come from certs.sh's folder.</summary>
    Public Sub Servir()
        m_Chave.ImportFromPem(File.ReadAllText(Path.Combine(m_Pasta, "at.key")))
        m_Servidor = X509Certificate2.CreateFromPemFile(Path.Combine(m_Pasta, "localhost.crt"), Path.Combine(m_Pasta, "localhost.key"))
        For Each Porta In {(701, "test.crt"), (401, "prod.crt")}
            Dim Cliente = X509CertificateLoader.LoadCertificateFromFile(Path.Combine(m_Pasta, Porta.Item2))
            Dim Escuta As New TcpListener(IPAddress.Loopback, Porta.Item1)
            Escuta.Start()
            Dim t As New Thread(Sub()
                                    Do
                                        Dim Ligacao = Escuta.AcceptTcpClient()
                                        Task.Run(Sub() Atender(Ligacao, Cliente))
                                    Loop
                                End Sub)
            t.Start()
        Next
        Console.WriteLine("Web service AT (stand-in) em https://localhost:701 e :401, NIF " & m_Nif)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub Atender(Ligacao As TcpClient, Cliente As X509Certificate2)
        Try
            Using Ssl As New SslStream(Ligacao.GetStream(), False,
                    Function(s, Certificado, c, e) Certificado IsNot Nothing AndAlso Certificado.GetCertHashString() = Cliente.GetCertHashString())
                Ssl.AuthenticateAsServer(m_Servidor, True, False)
                Dim Cabecalho As New StringBuilder
                Do Until Cabecalho.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim b = Ssl.ReadByte()
                    If b < 0 Then Return
                    Cabecalho.Append(ChrW(b))
                Loop
                If Cabecalho.ToString().IndexOf("100-continue", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Ssl.Write(Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf))
                End If
                ' The body length comes only from Content-Length. A chunked request has no such
                ' header, so the CInt of an empty match throws and the connection closes with only
                ' a console message. A standard HTTP/1.1 server accepts chunked bodies.
                Dim Corpo(CInt(Regex.Match(Cabecalho.ToString(), "Content-Length:\s*(\d+)", RegexOptions.IgnoreCase).Groups(1).Value) - 1) As Byte
                Ssl.ReadExactly(Corpo)
                Dim Estado As Integer = 200
                Dim Resposta = Responder(Encoding.UTF8.GetString(Corpo), Estado)
                Dim Dados = Encoding.UTF8.GetBytes(Resposta)
                Ssl.Write(Encoding.ASCII.GetBytes("HTTP/1.1 " & Estado & If(Estado = 200, " OK", " Internal Server Error") & vbCrLf &
                    "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & Dados.Length & vbCrLf &
                    "Connection: close" & vbCrLf & vbCrLf))
                Ssl.Write(Dados)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("Ligação recusada: " & ex.Message)
        End Try
    End Sub

    Private Function Responder(Pedido As String, ByRef Estado As Integer) As String
        Dim Doc As New XmlDocument
        Dim Valor = Function(Nome As String) Doc.SelectSingleNode("//*[local-name()='" & Nome & "']")?.InnerText
        Dim Aceite As Boolean
        Try
            Doc.LoadXml(Pedido)
            Using Aes = System.Security.Cryptography.Aes.Create()
                Aes.Key = m_Chave.Decrypt(Convert.FromBase64String(Valor("Nonce")), RSAEncryptionPadding.Pkcs1)
                Dim Senha = Encoding.UTF8.GetString(Aes.DecryptEcb(Convert.FromBase64String(Valor("Password")), PaddingMode.PKCS7))
                Dim Criado = Encoding.UTF8.GetString(Aes.DecryptEcb(Convert.FromBase64String(Valor("Created")), PaddingMode.PKCS7))
                Aceite = Valor("Username") = m_Nif & "/" & m_Utilizador AndAlso Senha = m_Senha AndAlso DateTime.TryParse(Criado, Nothing)
            End Using
        Catch ex As Exception
            Aceite = False
        End Try
        If Not Aceite Then
            Estado = 500
            Return Envelope("<S:Fault><faultcode>S:Client</faultcode><faultstring>Autenticação recusada: utilizador ou senha inválidos.</faultstring></S:Fault>")
        End If
        Dim Codigo As Integer = 0, Mensagem As String = "Documento registado com sucesso.", CodigoAT As String = ""
        If Valor("TaxRegistrationNumber") <> m_Nif Then
            Codigo = -1 : Mensagem = "O NIF do emitente não é o do utilizador."
        ElseIf String.IsNullOrEmpty(Valor("DocumentNumber")) OrElse String.IsNullOrEmpty(Valor("MovementType")) Then
            Codigo = -2 : Mensagem = "Documento sem número ou sem tipo."
        ElseIf Valor("Line") Is Nothing Then
            Codigo = -3 : Mensagem = "Documento sem linhas."
        Else
            CodigoAT = RandomNumberGenerator.GetHexString(12)
        End If
        Return Envelope("<doc:envioDocumentoTransporteResponseElem xmlns:doc=""https://servicos.portaldasfinancas.gov.pt/sgdtws/documentosTransporte/"">" &
            "<ResponseStatus><ReturnCode>" & Codigo & "</ReturnCode><ReturnMessage>" & Mensagem & "</ReturnMessage></ResponseStatus>" &
            "<DocumentNumber>" & SecurityElement.Escape(Valor("DocumentNumber")) & "</DocumentNumber>" &
            If(CodigoAT = "", "", "<ATDocCodeID>" & CodigoAT & "</ATDocCodeID>") & "</doc:envioDocumentoTransporteResponseElem>")
    End Function

    Private Shared Function Envelope(Corpo As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><S:Envelope xmlns:S=""http://schemas.xmlsoap.org/soap/envelope/""><S:Body>" & Corpo & "</S:Body></S:Envelope>"
    End Function

End Class
