Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml

Imports EnvioGT.Cyraren.Rotinas


''' <summary>
''' Sends one transport document from the SQL Server database to a SOAP web service over HTTPS and
''' records every attempt in the DocumentoEnvio and DocumentoEnvioE tables. EnviarDados is the only
''' public entry and fixes the order of work: it opens m_Conn, logs a pending attempt, calls
''' EncryptAT to fill the three encrypted credential fields, then GerarMensagemXmlString, which
''' reads those fields and queries m_Conn to build the envelope. It then posts the envelope with
''' PrepararSendMsg and reads the return code, messages and assigned code from the saved reply with
''' MostraResposta. Status moves between these methods through shared fields rather than return
''' values: m_ErroGrave marks an encryption, transport or parsing failure, m_ErroNoDocumento marks a
''' document whose data forbids sending, and m_ErroNumero holds a negative local code. The request
''' and reply are also written to S&lt;DocID&gt;.xml and R&lt;DocID&gt;.xml in the startup folder
''' and exposed through the read-only properties.
''' </summary>
Public Class ClsEnvio

    ''' <summary>
    ''' Company tax number with spaces and dots removed by the constructor; sent as
    ''' TaxRegistrationNumber and also used as the tax ID for own-entity and GD movements.
    ''' </summary>
    Private m_EmpresaNIF As String
    ''' <summary>
    ''' Web service user name; the constructor replaces this default with the tax number as passed,
    ''' a slash and the sub-user, e.g. "&lt;NIF&gt;/2" for sub-user "2".
    ''' </summary>
    Private m_UserWS As String = "999999990/1"
    ''' <summary>
    ''' Plain web service password; EncryptAT encrypts it into m_PassFinancasEncriptada, and only
    ''' that encrypted form is placed in the envelope.
    ''' </summary>
    Private m_UserWsPwd As String = "<WS_PASSWORD>"
    ''' <summary>
    ''' Application user written to ControloUser in every DocumentoEnvio and DocumentoEnvioE row
    ''' this class writes.
    ''' </summary>
    Private m_UserApp As String = "UTIL"
    Private m_DocID As Integer
    ''' <summary>
    ''' Chooses the test or production certificate and port in the constructor, and makes
    ''' EnviarDados prefix the stored message with "TESTE DE ENVIO:".
    ''' </summary>
    Private m_UsoParaTeste As Boolean

    ''' <summary>
    ''' Base64 outputs of EncryptAT, read by GerarMensagemXmlString for Password, Nonce and Created;
    ''' EncryptAT clears them on failure, so it must succeed before the envelope is built.
    ''' </summary>
    Private m_PassFinancasEncriptada As String
    Private m_ChaveSimetricaEncriptada As String
    Private m_DataCriacaoEncriptada As String

    ''' <summary>
    ''' Certificate holding the service's public RSA key, used only to encrypt the symmetric key
    ''' sent as Nonce.
    ''' </summary>
    Private m_CaminhoChavePublica As String = Application.StartupPath & "\ChaveCifraPublicaAT2027.cer"
    ''' <summary>
    ''' Endpoint; the constructor sets port 701 in test mode and 401 otherwise, and the host may be
    ''' swapped through configuration.
    ''' </summary>
    Private m_EnderecoWebService As String = "https://servicos.portaldasfinancas.gov.pt:701/sgdtws/documentosTransporte"
    ''' <summary>
    ''' PKCS#12 client certificate that PrepararSendMsg loads with m_SenhaCertificado and attaches
    ''' to every request.
    ''' </summary>
    Private m_CaminhoCertificado As String = Application.StartupPath & "\TesteWebServices.pfx"
    Private m_SenhaCertificado As String = "<TEST_CERTIFICATE_PASSWORD>"

    ''' <summary>
    ''' Serves both as the SOAPAction header and as the namespace bound to the doc prefix of the
    ''' request element.
    ''' </summary>
    Private Const SOAP_ACTION = "https://servicos.portaldasfinancas.gov.pt/sgdtws/documentosTransporte/"

    Private m_ConnectString As String
    ''' <summary>
    ''' Opened and closed by EnviarDados; GerarMensagemXmlString runs its queries on it and so works
    ''' only while EnviarDados holds it open.
    ''' </summary>
    Private m_Conn As SqlConnection
    ''' <summary>
    ''' Set by encryption, transport, building or reply-parsing failures; EnviarDados skips parsing
    ''' the reply once it is true and returns its negation.
    ''' </summary>
    Private m_ErroGrave As Boolean
    ''' <summary>
    ''' Negative local code: -101 HTTP error status, -102 other web failure, -103 other send
    ''' failure, -104 building failure, -105 reading the reply, -106 default, -121 reply parsing;
    ''' when any error flag is set it replaces the stored return code.
    ''' </summary>
    Private m_ErroNumero As Integer

    ''' <summary>
    ''' Set when the document data forbids sending (no lines, open document, unknown type, no
    ''' shipping means); blocks the send without setting m_ErroGrave.
    ''' </summary>
    Private m_ErroNoDocumento As Boolean

    ''' <summary>
    ''' Carries both local error text and the service's ReturnMessage text; EnviarDados stores its
    ''' first 250 characters in MsgResposta.
    ''' </summary>
    Private m_MensagemErro As String
    Private m_MensagemAT As String
    ''' <summary>
    ''' Code returned by the service as AtDocCodeID; the closing UPDATE writes it only when it is
    ''' not empty.
    ''' </summary>
    Private m_CodigoAT As String
    Private m_ComunicacaoOK As Boolean

    ''' <summary>
    ''' Both taken from the first document row in GerarMensagemXmlString: whether a DocumentoEnvio
    ''' row was joined (Enviado not -1) and its Reenvio count.
    ''' </summary>
    Private m_Repeticao As Boolean
    Private m_NumEnvios As Integer
    ''' <summary>
    ''' Return code text from the reply or, after an error, m_ErroNumero; EnviarDados turns it into
    ''' a number with Val, and 0 marks the document as sent.
    ''' </summary>
    Private m_ReturnCode As String = ""
    Private m_DocResponse As String = ""

    ''' <summary>
    ''' Last built request and raw reply, exposed as XMLMsg and XMLResp; the reply text is also
    ''' appended to parse errors in MostraResposta.
    ''' </summary>
    Private m_XMLMsg As String
    Private m_XMLResp As String
    ''' <summary>
    ''' Paths S&lt;DocID&gt;.xml and R&lt;DocID&gt;.xml in the startup folder, overwritten on every
    ''' send of the same document.
    ''' </summary>
    Private m_FileEnvio As String
    Private m_FileResposta As String


    ''' <summary>
    ''' Fixed by the constructor; the file is written by EnviarDados during a send.
    ''' </summary>
    Public ReadOnly Property FileEnvio As String
        Get
            Return m_FileEnvio
        End Get
    End Property
    Public ReadOnly Property FileResposta As String
        Get
            Return m_FileResposta
        End Get
    End Property

    Public ReadOnly Property XMLMsg As String
        Get
            Return m_XMLMsg
        End Get
    End Property

    Public ReadOnly Property XMLResp As String
        Get
            Return m_XMLResp
        End Get
    End Property

    ''' <summary>
    ''' Returns m_MensagemErro, which holds local errors and also the service's messages joined with
    ''' "/".
    ''' </summary>
    Public ReadOnly Property Mensagem As String
        Get
            Return m_MensagemErro
        End Get
    End Property
    ''' <summary>
    ''' Negative local code; meaningful only after EnviarDados, and -106 when a failure path sets no
    ''' other code.
    ''' </summary>
    Public ReadOnly Property ErroNumero As Integer
        Get
            Return m_ErroNumero
        End Get
    End Property
    ''' <summary>
    ''' False also when the document was rejected for its data or the service returned a non-zero
    ''' code; only encryption, transport, building and parsing failures set it.
    ''' </summary>
    Public ReadOnly Property ErroGrave As Boolean
        Get
            Return m_ErroGrave
        End Get
    End Property

    ''' <summary>
    ''' Fixes every path, credential and endpoint for a single document; the connection string is
    ''' only stored here and first used by EnviarDados.
    ''' </summary>
    Public Sub New(sConnection As String, sEmpNIF As String, Operacao As Integer, DocID As Integer, sUserWS As String, sUserWSPwd As String, sUserApp As String, bUsoTestes As Boolean)
        ' Dots and spaces are stripped, so "123 456.789" becomes "123456789".
        m_EmpresaNIF = sEmpNIF.Replace(" ", "")
        m_EmpresaNIF = m_EmpresaNIF.Replace(".", "")
        ' Uses sEmpNIF as passed, not the cleaned m_EmpresaNIF.
        m_UserWS = sEmpNIF & "/" & sUserWS
        m_UserWsPwd = sUserWSPwd
        m_DocID = DocID
        m_UserApp = sUserApp
        m_CaminhoChavePublica = Application.StartupPath & "\ChaveCifraPublicaAT2027.cer"
        m_UsoParaTeste = bUsoTestes
        ' Test mode picks the test certificate and port 701; otherwise the production certificate
        ' and port 401.
        If m_UsoParaTeste Then
            m_CaminhoCertificado = Application.StartupPath & "\TesteWebServices.pfx"
            m_SenhaCertificado = "<TEST_CERTIFICATE_PASSWORD>"
            m_EnderecoWebService = "https://servicos.portaldasfinancas.gov.pt:701/sgdtws/documentosTransporte"
        Else
            m_CaminhoCertificado = Application.StartupPath & "\999999990_2025.pfx"
            m_SenhaCertificado = "<CERTIFICATE_PASSWORD>"
            m_EnderecoWebService = "https://servicos.portaldasfinancas.gov.pt:401/sgdtws/documentosTransporte"
        End If
        ' ServidorWebServiceAT, when set, names the host that stands in the address's place.
        Dim sServidor As String = System.Configuration.ConfigurationManager.AppSettings("ServidorWebServiceAT")
        ' A missing key yields Nothing, which the VB <> comparison treats like an empty string, so
        ' the address stays as chosen above.
        If sServidor <> "" Then m_EnderecoWebService = m_EnderecoWebService.Replace("servicos.portaldasfinancas.gov.pt", sServidor)
        ' For DocID 57 the reply goes to R57.xml and the request to S57.xml.
        m_FileResposta = Application.StartupPath & "\R" & m_DocID.ToString & ".xml"
        m_FileEnvio = Application.StartupPath & "\S" & m_DocID.ToString & ".xml"
        m_ConnectString = sConnection

        m_ErroGrave = False
        m_MensagemErro = ""
    End Sub


    ''' <summary>
    ''' Posts the SOAP text and returns the reply body; on failure it returns error text instead and
    ''' sets m_ErroGrave, m_ErroNumero and m_MensagemErro, so callers must test m_ErroGrave rather
    ''' than the returned string.
    ''' </summary>
    Private Function PrepararSendMsg(lcXML As String) As String

        Dim MsgResp As String = "Error"

        Dim Certificate As X509Certificate2
        Dim ResponseStream As Stream

        Dim xmlmessage As String
        Dim content As Byte()
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim ex As WebException, e As Exception

        ' UTF-8 bytes match the charset declared in ContentType, and ContentLength must be this
        ' byte count, which exceeds the character count when the text holds accented letters.
        content = System.Text.Encoding.UTF8.GetBytes(lcXML)

        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(m_EnderecoWebService)
            request.Headers.Add("SOAPAction", SOAP_ACTION)

            ' The certificate file is loaded on every call; a wrong path or password throws an
            ' exception that is not a WebException and is caught below as -103.
            Certificate = New X509Certificate2(m_CaminhoCertificado,
                    m_SenhaCertificado,
                    X509KeyStorageFlags.DefaultKeySet)

            request.ClientCertificates.Add(Certificate)

            request.Method = "POST"
            request.ContentType = "text/xml; charset=utf-8"
            request.Accept = "text/xml"
            request.ContentLength = content.Length

            ResponseStream = request.GetRequestStream()
            ResponseStream.Write(content, 0, content.Length)
            ResponseStream.Close()

            ' GetResponse throws a WebException for HTTP error statuses, so a SOAP fault returned
            ' with such a status arrives through the ProtocolError branch, not here.
            response = request.GetResponse()

            ResponseStream = response.GetResponseStream()
            reader = New StreamReader(ResponseStream)

            xmlmessage = reader.ReadToEnd()

            reader.Close()
            ResponseStream.Close()
            response.Close()

            MsgResp = xmlmessage
        Catch ex
            m_ErroGrave = True
            ' ProtocolError means the server answered with an error status; its body is read and
            ' returned so it still reaches m_XMLResp and the R file.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                m_ErroNumero = -101
                m_MensagemErro = "PROTOCOLO WEB: " & ex.Message & vbCrLf & ex.Status.ToString & vbCrLf & ex.Response.ToString
                reader = New StreamReader(ex.Response.GetResponseStream())
                MsgResp = reader.ReadToEnd()
                m_MensagemErro = m_MensagemErro & vbCrLf & MsgResp
            Else
                ' No HTTP response exists in this branch, so the composed message itself is
                ' returned as the reply text.
                m_ErroNumero = -102
                m_MensagemErro = "ENVIO WEB: " & ex.Message & vbCrLf & ex.Status.ToString & vbCrLf & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")
                MsgResp = m_MensagemErro
            End If
        Catch e
            ' Any other failure, such as loading the client certificate, ends here with -103.
            m_ErroGrave = True
            m_ErroNumero = -103
            m_MensagemErro = "ENVIO DA MENSAGEM: " & e.Message
            MsgResp = e.Message
        End Try

        Return MsgResp
    End Function


    ''' <summary>
    ''' Builds the complete request from two queries on m_Conn: the first merges text-only lines
    ''' into the product line above them, the second writes the header once and one Line per row. It
    ''' returns whatever was built, so after a document or building error the text is left unclosed
    ''' and callers must test m_ErroNoDocumento and m_ErroGrave first.
    ''' </summary>
    Private Function GerarMensagemXmlString() As String
        Dim XmlStringBuild As New StringBuilder()

        Dim sTemp As String = ""
        Dim nTemp As Integer = 0

        Dim sSQL As String = ""

        Dim nReg As Integer = 0
        Dim bPodeEnviar As Boolean = True

        Dim sMorada As String, sCPostal As String, sLocal As String
        Dim dQuantidade As Decimal = 0.0

        Dim sMensagem As String = ""
        Dim sEmpresaMorada As String = ""
        Dim sEmpresaCpostal As String = ""
        Dim sEmpresaLocal As String = ""
        Dim sEmpresaPais As String = "PT"

        Dim vxTempID() As Integer = Nothing
        Dim vxTempTxt() As String = Nothing

        Dim nNPos As Integer = 0
        Dim nTempID As Integer = 0
        Dim nLastID As Integer = 0
        Dim nProdutoID As Integer = 0
        Dim sTexto As String = ""
        Dim sTextoLn As String = ""
        Dim nL As Integer = 0
        Dim mDtrL As SqlDataReader = Nothing

        ' Both flags are reset so a result left by an earlier call cannot block this one.
        m_ErroGrave = False
        m_ErroNoDocumento = False

        Try
            ' *** ENVELOPE SOAP ***
            XmlStringBuild.Append("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:doc=""" + SOAP_ACTION + Chr(34) + ">")
            XmlStringBuild.Append("<s:Header>")
            XmlStringBuild.Append("<wss:Security xmlns:wss=""http://schemas.xmlsoap.org/ws/2002/12/secext"">")
            XmlStringBuild.Append("<wss:UsernameToken>")
            ' Username goes in plain text; Password, Nonce and Created carry EncryptAT's Base64
            ' output: the encrypted password, the RSA-encrypted symmetric key and the encrypted
            ' timestamp.
            XmlStringBuild.Append("<wss:Username>" & m_UserWS & "</wss:Username>")
            XmlStringBuild.Append("<wss:Password>" & Me.m_PassFinancasEncriptada & "</wss:Password>")
            XmlStringBuild.Append("<wss:Nonce>" & Me.m_ChaveSimetricaEncriptada & "</wss:Nonce>")
            XmlStringBuild.Append("<wss:Created>" & Me.m_DataCriacaoEncriptada & "</wss:Created>")
            XmlStringBuild.Append("</wss:UsernameToken>")
            XmlStringBuild.Append("</wss:Security>")
            XmlStringBuild.Append("</s:Header>")
            XmlStringBuild.Append("<s:Body>")

            ' 
            ' Começar a ler o documento pelas linhas
            '
            Dim mCmdL As SqlCommand = m_Conn.CreateCommand

            '' ** CONFIGURAR E OBTER OS DADOS ****************
            sSQL = "SELECT IdlinhaDoc AS IdLinha, IdProduto, DesProduto As Descritivo " &
               " FROM LinhaDocumento " &
               " WHERE IdDocumento = " & Me.m_DocID.ToString() & " ORDER BY NumLinhaDoc "

            ' Lines in document order; IdProduto 0 marks a text-only line that continues the
            ' description of the product line before it.
            mCmdL.CommandType = CommandType.Text
            mCmdL.CommandText = sSQL
            mDtrL = mCmdL.ExecuteReader
            nLastID = -1
            sTexto = ""

            nNPos = 0
            ' Index 0 is a placeholder; grouped entries occupy 1 to nNPos, and the lookup in the
            ' second loop starts at 1.
            ReDim Preserve vxTempID(nNPos)
            ReDim Preserve vxTempTxt(nNPos)

            ' Rows (id 10, product 5, "Box"), (11, 0, "red"), (12, 0, "large"), (13, 7, "Bag")
            ' give entries (10, "Box" CRLF "red" CRLF "large") and (13, "Bag"); a text line before
            ' any product line sets nothing, and after a text-only line with no text, later text
            ' lines attach to nothing.
            Do While mDtrL.Read
                ' *** VERIFICAR SE UM CODIGO INVALIDO PARA MAIS DE UMA LINHA
                nTempID = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("IdLinha")))
                nProdutoID = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("IdProduto")))
                sTextoLn = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Descritivo")))
                ' A product line is open when nLastID > 0; only then does a non-empty text-only
                ' line join its text with CRLF.
                If nProdutoID = 0 And sTextoLn.Trim.Length > 0 And nLastID > 0 Then
                    If nLastID > 0 Then sTexto = sTexto & IIf(Len(sTexto) > 0, vbCrLf, "") & sTextoLn
                Else
                    ' *** ADICIONAR LINHA ************************
                    If nLastID > 0 Then
                        nNPos = nNPos + 1
                        ReDim Preserve vxTempID(nNPos)
                        ReDim Preserve vxTempTxt(nNPos)
                        vxTempID(nNPos) = nLastID
                        vxTempTxt(nNPos) = sTexto
                    End If
                    If nProdutoID > 0 Then
                        nLastID = nTempID
                        sTexto = sTextoLn
                    Else
                        nLastID = -1
                    End If
                End If
            Loop

            ' Stores the group still open when the rows run out.
            If nLastID > 0 Then
                nNPos = nNPos + 1
                ReDim Preserve vxTempID(nNPos)
                ReDim Preserve vxTempTxt(nNPos)
                vxTempID(nNPos) = nLastID
                vxTempTxt(nNPos) = sTexto
            End If

            ' The reader must close before mCmdL runs the next query, because a SqlConnection
            ' without MARS allows only one open reader.
            mDtrL.Close()

            ' GERAR CABEÇALHO *********************

            sSQL = "SELECT T.SAFTTipoDoc, D.SAFT_TxtNo," &
           " (SELECT Empresa From Config where Id = 2) AS NomeEmpresa, " &
           " (SELECT MoradaEmpresa From Config where Id = 2) AS MoraEmpresa, " &
           " (SELECT CodPostalEmpresa From Config where Id = 2) AS CPEmpresa, " &
           " D.NomeCliente, D.MoradaCliente, D.CpostalCliente, D.NContribuinteCliente, " &
           " D.LocalCarga, D.Localdescarga, D.HoraCarga, D.HoraDescarga, D.DataCarga, D.DataDescarga, " &
           " D.DataEmiDocumento, D.MeioExpDocumento, D.Facturado, " &
           " ISNULL(A.IdArmazem,0) As ArmazemID, ISNULL(A.MoraArmazem,'') AS MoraArmazem, " &
           " ISNULL(A.CPostalArmazem,'') AS CPostalArmazem, " &
           " D.TipoDestDocumento As TipoEntidade, ISNULL(DE.AtDocCodeID,'') as AtCodeID, " &
           " ISNULL(DD.Morada,'') AS MoraDescarga, ISNULL(DD.Cpostal,'') AS CPostalDescarga, " &
           " ISNULL(DD.Localidade,'') AS LocalidadeDescarga, " &
           " ISNULL(DC.Morada,'') AS Moracarga, ISNULL(DC.CPostal,00) AS CPostalCarga, " &
           " ISNULL(DC.Localidade,'') AS LocalidadeCarga,  " &
           " ISNULL(DE.Envio,-1) As Enviado, ISNULL(DE.Reenvio,0) As Reenviado, " &
           " ISNULL(DO.IdDocumento, 0) as IdOrigem, ISNULL(DO.SAFT_TxtNo,'') AS RefOrigem, " &
           " L.IdLinhaDoc as IdLinha, " &
           " L.DesProduto as DesignLinha, L.QuantLinhaDoc as Quantidade, L.UnidLinhaDoc As Unidade, " &
           " CASE WHEN L.QuantLinhaDoc = 0 THEN 0.00 ELSE ROUND(L.LiquidoLinhaDoc / L.QuantLinhaDoc,2) END AS Pvp, " &
           "  D.ATCUD " &
           " FROM Documento AS D " &
           " INNER JOIN TipoDocumento AS T ON D.IdTipoDoc = T.IdTipoDoc " &
           " LEFT JOIN DocumentoCarga AS DD ON ( D.IdDocumento = DD.IdDocumento AND DD.Tipo = 1 ) " &
           " LEFT JOIN DocumentoCarga AS DC ON ( D.IdDocumento = DC.IdDocumento AND DC.Tipo = 0 ) " &
           " LEFT JOIN Armazem AS A ON D.IdArmazemRef = A.IdArmazem " &
           " LEFT JOIN DocumentoEnvio AS DE ON D.IdDocumento = DE.IdDocumento " &
           " INNER JOIN LinhaDocumento AS L ON D.IdDocumento = L.IdDocumento " &
           " LEFT JOIN Documento AS DO ON L.IdDocOrigem = DO.IdDocumento " &
           " WHERE D.IdDocumento = " & Me.m_DocID.ToString() &
           " AND L.QuantLinhaDoc > 0 " &
           " ORDER BY L.NumLinhaDoc "

            ' One row per line with positive quantity, each repeating the header columns; Pvp is
            ' net amount over quantity rounded to 2 places, so 10.00 for 3 units gives 3.33, and a
            ' document whose lines all have quantity 0 or less ends as "sem linhas".
            mCmdL.CommandType = CommandType.Text
            mCmdL.CommandText = sSQL
            mDtrL = mCmdL.ExecuteReader

            nReg = 0
            ' The header is written only from the first row; once bPodeEnviar is false the loop
            ' stops after the current row, whose Line is still appended.
            Do While mDtrL.Read And bPodeEnviar
                nReg = nReg + 1

                If nReg = 1 Then
                    ' Enviado is -1 only when no DocumentoEnvio row was joined.
                    nTemp = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("Enviado")))
                    m_Repeticao = (nTemp <> -1)
                    m_NumEnvios = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("Reenviado")))

                    XmlStringBuild.Append("<doc:envioDocumentoTransporteRequestElem>")

                    '  <TaxRegistrationNumber>
                    XmlStringBuild.Append("<TaxRegistrationNumber>" & m_EmpresaNIF & "</TaxRegistrationNumber>")

                    '  <CompanyName>
                    sTemp = CVStringXML(Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("NomeEmpresa"))))
                    XmlStringBuild.Append("<CompanyName>" & sTemp & "</CompanyName>")

                    '  <CompanyAddress> / <Addressdetail>
                    XmlStringBuild.Append("<CompanyAddress>")
                    sEmpresaMorada = CVStringXML(Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraEmpresa"))))
                    XmlStringBuild.Append("<Addressdetail>" & sEmpresaMorada & "</Addressdetail>")

                    ' The postal field holds an 8-character code followed by the locality, so
                    ' "1234-567 Town" gives PostalCode "1234-567" and City "Town"; a value shorter
                    ' than 8 characters throws and ends the build as -104.
                    sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPEmpresa")))
                    sEmpresaLocal = sTemp.Substring(8).Trim()
                    sEmpresaCpostal = sTemp.Substring(0, 8)

                    '  <City>
                    XmlStringBuild.Append("<City>" & CVStringXML(sEmpresaLocal) & "</City>")

                    '  <PostalCode>
                    XmlStringBuild.Append("<PostalCode>" & sEmpresaCpostal & "</PostalCode>")

                    '  <Country>PT</Country>
                    XmlStringBuild.Append("<Country>" & sEmpresaPais & "</Country>")
                    XmlStringBuild.Append("</CompanyAddress>")


                    '  <DocumentNumber>FT XX/456</DocumentNumber>
                    sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("SAFT_TxtNo")))
                    XmlStringBuild.Append("<DocumentNumber>" & sTemp & "</DocumentNumber>")

                    ' ** Inserido a 2024.01.03 *****
                    sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("ATCUD")))
                    ' ATCUD is omitted when empty.
                    If sTemp.Trim.Length > 0 Then XmlStringBuild.Append("<ATCUD>" & sTemp & "</ATCUD>")

                    ' Inserido a 15/03/2022
                    '  <ATDocCodeID> AT Code reserved for the Transportation Document ID </ATDocCodeID>
                    sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("AtCodeID")))
                    ' ATDocCodeID is sent only when DocumentoEnvio already holds a code from an
                    ' earlier reply.
                    If sTemp.Length > 0 Then XmlStringBuild.Append("<ATDocCodeID>" & sTemp & "</ATDocCodeID>")

                    '              <MovementStatus>N</MovementStatus>
                    ' ** Antes enviado sempre "A" (Modelo 1). Agora no MODELO 2, se documento emitido = "N", se em elaboração = "A"
                    '    Notas: O valor a atribuir ao campo “TaxPayable” só pode ser nulo no caso de o documento estar ainda por facturar “MovementStatus”= A.
                    nTemp = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("Facturado")))
                    ' Facturado 0 blocks the send with "Documento em aberto!"; 1 gives status N
                    ' and any other value A.
                    If nTemp = 0 Then
                        bPodeEnviar = False
                        sMensagem = "Documento em aberto!"
                    Else
                        If nTemp = 1 Then
                            sTemp = "N"
                        Else
                            sTemp = "A"
                        End If
                        XmlStringBuild.Append("<MovementStatus>" & sTemp & "</MovementStatus>")

                        '  <MovementDate>2022-02-14</MovementDate>
                        sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("DataEmiDocumento")))
                        XmlStringBuild.Append("<MovementDate>" & sTemp & "</MovementDate>")

                        '              <MovementType>GT</MovementType>
                        nTemp = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("SAFTTipoDoc")))

                        ' Maps the numeric type to the movement type; an unknown number still
                        ' writes "??" but blocks the send, and the rest of the header is still
                        ' built.
                        Select Case nTemp
                            Case 12 : sTemp = "GR"
                            Case 13 : sTemp = "GT"
                            Case 20 : sTemp = "GC"
                            Case 21 : sTemp = "GD"
                            Case 22 : sTemp = "GA"
                            Case Else
                                sTemp = "??"
                                bPodeEnviar = False
                                sMensagem = "Tipo de Documento inválido!"
                        End Select
                        ' The type is kept in sTipoDoc because sTemp is reused for the tax ID and
                        ' addresses.
                        Dim sTipoDoc = sTemp

                        XmlStringBuild.Append("<MovementType>" & sTemp & "</MovementType>")

                        '<CustomerTaxID> ou <SupplierTaxID>
                        Dim nTipoEntidade As Integer = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("TipoEntidade")))
                        ' TipoEntidade 3 or a GD movement takes the company's own number,
                        ' otherwise the customer's number without spaces or dots; TipoEntidade 2
                        ' writes it as SupplierTaxID, any other value as CustomerTaxID.
                        If nTipoEntidade = 3 Or sTemp = "GD" Then
                            sTemp = m_EmpresaNIF
                        Else
                            sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("NContribuinteCliente")))
                            sTemp = sTemp.Replace(" ", "")
                            sTemp = sTemp.Replace(".", "")
                        End If
                        If nTipoEntidade = 2 Then
                            XmlStringBuild.Append("<SupplierTaxID>" & sTemp & "</SupplierTaxID>")
                        Else
                            XmlStringBuild.Append("<CustomerTaxID>" & sTemp & "</CustomerTaxID>")
                        End If

                        ' *** CLIENTE
                        sMorada = CVStringXML(Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoradaCliente"))))
                        ' The customer postal field uses the same split: first 8 characters as
                        ' PostalCode, the rest as City.
                        sCPostal = CVStringXML(Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalCliente"))))
                        sLocal = CVStringXML(sCPostal.Substring(8).Trim())
                        sCPostal = sCPostal.Substring(0, 8).Trim()

                        XmlStringBuild.Append("<CustomerAddress>")
                        XmlStringBuild.Append("<Addressdetail>" & sMorada & "</Addressdetail>")
                        XmlStringBuild.Append("<City>" & sLocal & "</City>")
                        XmlStringBuild.Append("<PostalCode>" & sCPostal & "</PostalCode>")
                        XmlStringBuild.Append("<Country>PT</Country>")
                        XmlStringBuild.Append("</CustomerAddress>")

                        ' *** LOCAL DO CLIENTE


                        sTemp = CVStringXML(Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("NomeCliente"))))
                        XmlStringBuild.Append("<CustomerName>" & sTemp & "</CustomerName>")

                        ' *** **** <AddressTo>
                        If sTipoDoc <> "GD" Then
                            ' For movements other than GD the unload address is used, falling back
                            ' to the customer's address when its street is blank.
                            sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalDescarga")))
                            sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraDescarga")))
                            sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalDescarga")))
                            sLocal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalidadeDescarga")))
                            If sMorada.Trim.Length = 0 Then
                                sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoradaCliente")))
                                sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalCliente")))
                                sLocal = sCPostal.Substring(8).Trim()
                                sCPostal = sCPostal.Substring(0, 8).Trim()
                            End If
                        Else
                            ' For GD the unload address falls back to the referenced warehouse
                            ' when ArmazemID > 0, else to the company address.
                            sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalDescarga")))
                            sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraDescarga")))
                            sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalDescarga")))
                            sLocal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalidadeDescarga")))
                            If sMorada.Length = 0 Then
                                nTemp = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("ArmazemID")))
                                If nTemp > 0 Then
                                    sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraArmazem")))
                                    sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalArmazem")))
                                Else
                                    sMorada = sEmpresaMorada
                                    ' Rejoins code and locality so the same 8-character split
                                    ' applies: "1234-567" and "Town" become "1234-567 Town" and
                                    ' split back unchanged.
                                    sCPostal = sEmpresaCpostal & " " & sEmpresaLocal
                                End If
                                sLocal = sCPostal.Substring(8).Trim()
                                sCPostal = sCPostal.Substring(0, 8).Trim()
                            End If
                        End If
                        XmlStringBuild.Append("<AddressTo>")
                        XmlStringBuild.Append("<Addressdetail>" & CVStringXML(sMorada) & "</Addressdetail>")
                        XmlStringBuild.Append("<City>" & CVStringXML(sLocal) & "</City>")
                        XmlStringBuild.Append("<PostalCode>" & sCPostal & "</PostalCode>")
                        XmlStringBuild.Append("<Country>PT</Country>")
                        XmlStringBuild.Append("</AddressTo>")

                        ' *** <AddressFrom> caso seja diferente de Address To
                        If sTipoDoc <> "GD" Then
                            ' AddressFrom mirrors AddressTo with the fallbacks swapped: other
                            ' types fall back to warehouse or company, GD to the customer.
                            sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Localcarga")))
                            sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Moracarga")))
                            sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalCarga")))
                            sLocal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalidadeCarga")))
                            If sMorada.Length = 0 Then
                                nTemp = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("ArmazemID")))
                                If nTemp > 0 Then
                                    sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraArmazem")))
                                    sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalArmazem")))
                                Else
                                    sMorada = sEmpresaMorada
                                    sCPostal = sEmpresaCpostal & " " & sEmpresaLocal
                                End If
                                sLocal = sCPostal.Substring(8).Trim()
                                sCPostal = sCPostal.Substring(0, 8).Trim()
                            End If
                        Else
                            sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Localcarga")))
                            sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoraCarga")))
                            sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalCarga")))
                            sLocal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("LocalidadeCarga")))
                            If sMorada.Trim.Length = 0 Then
                                sMorada = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MoradaCliente")))
                                sCPostal = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("CPostalCliente")))
                                sLocal = sCPostal.Substring(8).Trim()
                                sCPostal = sCPostal.Substring(0, 8).Trim()
                            End If
                        End If
                        XmlStringBuild.Append("<AddressFrom>")
                        XmlStringBuild.Append("<Addressdetail>" & CVStringXML(sMorada) & "</Addressdetail>")
                        XmlStringBuild.Append("<City>" & CVStringXML(sLocal) & "</City>")
                        XmlStringBuild.Append("<PostalCode>" & sCPostal & "</PostalCode>")
                        XmlStringBuild.Append("<Country>PT</Country>")
                        XmlStringBuild.Append("</AddressFrom>")

                        '              <MovementStartTime>2022-02-07T10:00:00</MovementStartTime>
                        sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Datacarga")))
                        ' DataCarga and HoraCarga are joined with "T" and seconds are added, so a
                        ' HoraCarga of "10:30" gives "T10:30:00"; HoraCarga is expected to hold
                        ' only HH:mm.
                        sTemp = sTemp & "T" & Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("HoraCarga"))) & ":00"
                        XmlStringBuild.Append("<MovementStartTime>" & sTemp & "</MovementStartTime>")

                        ' *** <VehicleID>
                        sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("MeioExpDocumento")))

                        ' Blank shipping means blocks the send; longer values are cut to the first
                        ' 32 characters.
                        If sTemp.Length = 0 Then
                            bPodeEnviar = False
                            sMensagem = "Documento sem meio de expedição!"
                        Else
                            sTemp = Left(sTemp, 32)
                        End If

                        XmlStringBuild.Append("<VehicleID>" & CVStringXML(sTemp) & "</VehicleID>")
                    End If

                End If

                ' *************************************************************************************
                XmlStringBuild.Append("<Line>")

                nLastID = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("IdOrigem")))
                nTempID = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("IdLinha")))

                ' A linear search over the groups from the first pass; when this line heads a
                ' group its merged text replaces the line's own description.
                nL = 0
                For i = 1 To nNPos
                    If vxTempID(i) = nTempID Then
                        nL = i
                        Exit For
                    End If
                Next
                If nL > 0 Then
                    sTemp = vxTempTxt(nL)
                Else
                    sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("DesignLinha")))
                End If

                ' Blank text becomes "#Não preenchida#" and text over 200 characters is cut to its
                ' first 200.
                If sTemp.Length = 0 Then
                    sTemp = "#Não preenchida#"
                ElseIf sTemp.Length > 200 Then
                    sTemp = sTemp.Substring(0, 200)
                End If

                '  <ProductDescription>Pedido de Orçamento nº 0045/2020</ProductDescription>
                XmlStringBuild.Append("<ProductDescription>" & CVStringXML(sTemp) & "</ProductDescription>")


                '  <Quantity>1.00</Quantity>
                dQuantidade = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("Quantidade")))
                ' Formatted with two decimals under the current culture and then any comma becomes
                ' a dot, so 2.5 ends as "2.50" whichever separator the culture uses.
                sTemp = dQuantidade.ToString("#0.00").Replace(",", ".")
                XmlStringBuild.Append("<Quantity>" & sTemp & "</Quantity>")


                '  <UnitOfMeasure>1</UnitOfMeasure>
                sTemp = Trim("" & mDtrL.GetString(mDtrL.GetOrdinal("Unidade")))
                ' A blank unit becomes "#N/D#".
                If sTemp.Length = 0 Then sTemp = "#N/D#"

                XmlStringBuild.Append("<UnitOfMeasure>" & sTemp & "</UnitOfMeasure>")

                '  <UnitPrice>1.00</UnitPrice>
                dQuantidade = Trim("" & mDtrL.GetValue(mDtrL.GetOrdinal("pvp")))
                ' Unit price goes through the same two-decimal, dot-separated formatting as
                ' Quantity.
                sTemp = dQuantidade.ToString("#0.00").Replace(",", ".")
                XmlStringBuild.Append("<UnitPrice>" & sTemp & "</UnitPrice>")

                XmlStringBuild.Append("</Line>")

            Loop
            mDtrL.Close()

            ' The envelope is closed only when at least one row was read and nothing blocked the
            ' send; otherwise the message names the document, e.g. "Documento ID= 57 Documento em
            ' aberto!".
            If nReg >= 1 And bPodeEnviar Then
                XmlStringBuild.Append("</doc:envioDocumentoTransporteRequestElem>")


                XmlStringBuild.Append("</s:Body>")
                XmlStringBuild.Append("</s:Envelope>")

                m_ErroNoDocumento = False
            Else
                m_ErroNoDocumento = True
                If bPodeEnviar Then
                    m_MensagemErro = "Documento ID= " & Me.m_DocID.ToString & " sem linhas!"
                Else
                    m_MensagemErro = "Documento ID= " & Me.m_DocID.ToString & " " & sMensagem
                End If
            End If

            Try
                mDtrL.Close()
            Catch ex As Exception

            End Try


        Catch ex As Exception
            ' The reader is closed so EnviarDados can still run its result commands on the same
            ' connection.
            If mDtrL IsNot Nothing Then mDtrL.Close()
            m_ErroGrave = True
            m_ErroNumero = -104
            m_MensagemErro = "CONSTRUÇÃO DA MENSAGEM A ENVIAR:" & ex.Message
        End Try

        ' Kept even when partial, so XMLMsg shows how far the build got.
        m_XMLMsg = XmlStringBuild.ToString

        Return XmlStringBuild.ToString

    End Function


    ''' <summary>
    ''' Fills the same three fields as EncryptAT: imports the service certificate, encrypts the
    ''' password and a UTC timestamp of pattern yyyy-MM-ddTHH:mm:ss.ffZ, and RSA-encrypts the
    ''' symmetric key; it reports failure only through its Boolean and m_MensagemErro, leaving
    ''' m_ErroGrave untouched.
    ''' </summary>
    Private Function ConstruirAsCredenciais() As Boolean
        Dim bOK As Boolean = True

        Try
            ' ** Carregar o certificado ***
            Dim certificadoAT As New X509Certificate2()
            certificadoAT.Import(m_CaminhoChavePublica)

            ' ** Componentes da chave pública de cifra do serviço SOAP
            Dim rsaKey As String = certificadoAT.PublicKey.Key.ToXmlString(includePrivateParameters:=False)


            ' ** Produzir a data actual no formato UTC e ISO8601
            Dim dt As System.DateTime = System.DateTime.UtcNow
            Dim dataCriacao As String = dt.ToString("yyyy-MM-ddTHH:mm:ss.ff") & "Z"

            Dim rm As New RijndaelManaged()

            ' ** Gerar uma chave simétrica para ser usada com algoritmo AES
            rm.GenerateKey()
            rm.Mode = CipherMode.ECB
            rm.Padding = PaddingMode.PKCS7


            Dim ChaveS1 As String = rm.Key.ToString
            Dim ChaveS2 As Byte() = rm.Key

            ' Simetric Cipher

            Dim simAlg As SymmetricAlgorithm = SymmetricAlgorithm.Create()

            ' Key and IV both take the bytes of rm.IV, and that same value is RSA-encrypted at the
            ' end, so the Nonce carries the key actually used.
            simAlg.Key = rm.IV
            simAlg.IV = rm.IV
            simAlg.Mode = CipherMode.ECB

            '' *** Cifrar para o destinatário as credenciais ***
            Dim passAesStream = New MemoryStream()
            Dim passAesCryptoStream = New CryptoStream(passAesStream,
                    simAlg.CreateEncryptor(simAlg.Key, simAlg.IV), CryptoStreamMode.Write)

            ' Disposing the writer flushes it and closes the CryptoStream, which writes the final
            ' padded block before passAesStream is read.
            Using passAesStreamWriter = New StreamWriter(passAesCryptoStream)
                passAesStreamWriter.Write(m_UserWsPwd)
            End Using

            '' *** Cifrar o timestamp para o destinatário ***
            Dim dataCriacaoAesStream = New MemoryStream()
            Dim dataCriacaoAesCryptoStream = New CryptoStream(dataCriacaoAesStream,
                    simAlg.CreateEncryptor(simAlg.Key, simAlg.IV), CryptoStreamMode.Write)

            Using dataCriacaoAesStreamWriter = New StreamWriter(dataCriacaoAesCryptoStream)
                dataCriacaoAesStreamWriter.Write(dataCriacao)
            End Using

            m_PassFinancasEncriptada = Convert.ToBase64String(passAesStream.ToArray)
            m_DataCriacaoEncriptada = Convert.ToBase64String(dataCriacaoAesStream.ToArray)

            ' *** Cifrar o segredo para a AT. O segredo será a chave de cifra anterior
            ' *** O utilizador só pode enviar o Username/Password depois de receber
            ' *** uma resposta com sucesso do serviço SOAP ***
            Dim rsa As New RSACryptoServiceProvider()
            rsa.FromXmlString(rsaKey)
            Dim chaveSimetricaCifrada() As Byte = rsa.Encrypt(simAlg.Key, False)

            ' *** Enviar o valor da chave simétrica cifrada em Base64 para o SOAP ***
            m_ChaveSimetricaEncriptada = Convert.ToBase64String(chaveSimetricaCifrada)

        Catch ex As Exception
            bOK = False
            m_MensagemErro = "Contruir credenciais: " & ex.Message
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Produces the three encrypted WS-Security values: a fresh random key encrypts the password
    ''' and a UTC timestamp with PKCS7 padding, and that key is RSA-encrypted under the service's
    ''' public key. On any exception all three fields are cleared and m_ErroGrave set, and the
    ''' result is Not m_ErroGrave.
    ''' </summary>
    Private Function EncryptAT() As Boolean
        Try

            ' ** Localização de chave pública para cifra do Username/Password ***
            Dim CaminhoChavePublicaATCertificado As String = m_CaminhoChavePublica

            ' ** Username/Password da AT. No caso de ser utilizado um utilizador, este é o próprio NIF do outorgante
            Dim passFinancasATWS As String = m_UserWsPwd

            ' Format "s" gives yyyy-MM-ddTHH:mm:ss; the appended Z marks it as UTC, matching
            ' UtcNow.
            Dim dataCriacao As String = DateTime.UtcNow.ToString("s") & "Z"

            ' ** Carregar o certificado ***
            Dim certificadoAT As New X509Certificate2(CaminhoChavePublicaATCertificado)

            ' ** Componentes da chave pública de cifra do serviço SOAP
            Dim rsaKey As String = certificadoAT.PublicKey.Key.ToXmlString(includePrivateParameters:=False)

            ' ** Gerar uma chave simétrica para ser usada com algoritmo AES
            Dim r As RandomNumberGenerator = RandomNumberGenerator.Create()
            ' Bounds 0 to 15 give 16 bytes, a 128-bit key.
            Dim chaveAES(15) As Byte
            r.GetBytes(chaveAES)

            ' ** Cifrar para o destinatário as credenciais ***
            Dim simAlg As SymmetricAlgorithm = SymmetricAlgorithm.Create()

            simAlg.Key = chaveAES
            simAlg.IV = chaveAES
            ' ECB mode does not use the IV, so each 16-byte block of password or timestamp is
            ' encrypted with the key alone.
            simAlg.Mode = CipherMode.ECB
            simAlg.Padding = PaddingMode.PKCS7

            Dim passAesStream = New MemoryStream()
            Dim passAesCryptoStream = New CryptoStream(passAesStream, simAlg.CreateEncryptor(simAlg.Key, simAlg.IV), CryptoStreamMode.Write)
            ' Disposing the writer closes the CryptoStream and flushes the last padded block,
            ' which must happen before passAesStream.ToArray is read below.
            Using passAesStreamWriter = New StreamWriter(passAesCryptoStream)
                passAesStreamWriter.Write(passFinancasATWS)
            End Using

            ' ** Cifrar o timestamp para o destinatário ***
            Dim dataCriacaoAesStream = New MemoryStream()
            Dim dataCriacaoAesCryptoStream = New CryptoStream(dataCriacaoAesStream, simAlg.CreateEncryptor(simAlg.Key, simAlg.IV), CryptoStreamMode.Write)
            Using dataCriacaoAesStreamWriter = New StreamWriter(dataCriacaoAesCryptoStream)
                dataCriacaoAesStreamWriter.Write(dataCriacao)
            End Using

            Dim passAesCifrada As String = Convert.ToBase64String(passAesStream.ToArray)
            Dim dataCriacaoCifrada As String = Convert.ToBase64String(dataCriacaoAesStream.ToArray)


            ' *** Cifrar o segredo para a AT. O segredo será a chave de cifra anterior
            ' *** O utilizador só pode enviar o Username/Password depois de receber
            ' *** uma resposta com sucesso do serviço SOAP ***
            Dim rsa = New RSACryptoServiceProvider()
            rsa.FromXmlString(rsaKey)
            ' False selects PKCS#1 v1.5 padding rather than OAEP; the service must decrypt with
            ' the same scheme.
            Dim chaveSimetricaCifrada() As Byte = rsa.Encrypt(chaveAES, False)

            ' *** Enviar o valor da chave simétrica cifrada em Base64 para o SOAP ***
            Dim chaveSimetricaCifradaB64 As String = Convert.ToBase64String(chaveSimetricaCifrada)

            m_PassFinancasEncriptada = passAesCifrada
            m_DataCriacaoEncriptada = dataCriacaoCifrada
            m_ChaveSimetricaEncriptada = chaveSimetricaCifradaB64

            ' Reset on success; this is the first point in a send where m_ErroGrave is cleared
            ' before GerarMensagemXmlString clears it again.
            m_ErroGrave = False
        Catch ex As Exception
            m_PassFinancasEncriptada = ""
            m_DataCriacaoEncriptada = ""
            m_ChaveSimetricaEncriptada = ""
            m_ErroGrave = True
            m_MensagemErro = "FALHA NA ENCRIPTAÇÃO:" & ex.Message
        End Try
        Return Not m_ErroGrave
    End Function

    ''' <summary>
    ''' Reads the saved reply file and copies ReturnCode, ReturnMessage, AtDocCodeID and
    ''' DocumentNumber into fields; malformed XML or a read failure sets m_ErroGrave with -121 and
    ''' appends the raw reply to the message.
    ''' </summary>
    Private Sub MostraResposta(sFile As String)
        Dim xmlreader As XmlTextReader = New XmlTextReader(sFile)
        ' Resolver set to Nothing so no external DTD or entity is fetched while reading the reply.
        xmlreader.XmlResolver = Nothing

        m_ReturnCode = ""
        m_DocResponse = ""

        Try
            While (xmlreader.Read())
                ' *** CRIADO PELO PROGRAMA
                If xmlreader.Name.ToString() = "ReturnCode" Then
                    m_ReturnCode = Trim(xmlreader.ReadString())
                End If
                ' *** CRIADO PELO PROGRAMA
                If xmlreader.Name.ToString() = "ReturnMessage" Then
                    ' Several ReturnMessage elements join with "/", so "A" then "B" gives "A/B".
                    m_MensagemErro = m_MensagemErro + IIf(m_MensagemErro.Length > 0, "/", "") + Trim(xmlreader.ReadString())
                End If
                ' ** Devolvido pela resposta do webservice

                If xmlreader.Name.ToString.ToUpper = "AtDocCodeID".ToUpper Then
                    m_CodigoAT = Trim(xmlreader.ReadString())
                End If

                If xmlreader.Name.ToString.ToUpper = "DocumentNumber".ToUpper Then
                    m_DocResponse = Trim(xmlreader.ReadString())
                End If

            End While

        Catch ex As XmlException
            m_MensagemErro = "XML RESPOSTA: " & ex.Message & vbCrLf & m_XMLResp
            m_ErroGrave = True
            m_ErroNumero = -121
        Catch ex As Exception
            m_MensagemErro = "LER RESPOSTA: " & ex.Message & vbCrLf & m_XMLResp
            m_ErroGrave = True
            m_ErroNumero = -121
        Finally
            ' The reader is closed in every path, releasing the R file.
            xmlreader.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the whole send for one document: logs a pending attempt, encrypts, builds, posts,
    ''' parses, then records the result in both tables. True means only that no grave error
    ''' occurred; a non-zero service code or a document rejected while building still returns True,
    ''' with the outcome left in Resposta and Mensagem.
    ''' </summary>
    Public Function EnviarDados() As Boolean
        Dim lcXML As String = ""

        Dim sSQL As String = "", nResposta As Integer = 0

        Dim lcRes As String = ""

        Dim nPasso As Integer = 0

        Me.m_CodigoAT = ""
        m_ComunicacaoOK = False

        m_MensagemErro = ""
        m_MensagemAT = ""
        m_ErroGrave = False
        m_Repeticao = False
        m_NumEnvios = -1
        m_ReturnCode = ""

        ' -106 is the code that stands when a failure sets no other number, such as EncryptAT
        ' failing or a document rejected by GerarMensagemXmlString.
        m_ErroNumero = -106

        Try
            m_Conn = New SqlConnection(m_ConnectString)

            m_Conn.Open()
            Dim mCmd As SqlCommand = m_Conn.CreateCommand
            ' *************************************************************************************************
            ' Verifica se já existe.
            ' *************************************************************************************************
            nResposta = -900

            ' The attempt is first recorded as pending with Resposta -900 and this message, so an
            ' interrupted send leaves that mark in the tables.
            m_MensagemErro = "Aguardar Envio"
            ' Because nResposta is not 0 here, the IIf yields "Envio", keeping the column's
            ' current value; Reenvio counts every attempt, pending ones included.
            sSQL = "UPDATE DocumentoEnvio " &
                    " SET Envio = " & IIf(nResposta = 0, "1", "Envio") &
                        ", Reenvio = Reenvio + 1" &
                        ", Resposta = " & nResposta.ToString &
                        ", MsgResposta = @MsgResposta" &
                        ", ControloUser = @ControloUser" &
                        ", ControloData = CONVERT(NVARCHAR(10), getdate(), 120) " &
                        ", DtHrEnvio = CONVERT(NVARCHAR(5), Getdate(), 108) "
            sSQL = sSQL & " WHERE IdDocumento = " & m_DocID.ToString

            mCmd.CommandText = sSQL
            mCmd.CommandType = CommandType.Text
            mCmd.Parameters.Clear()
            mCmd.Parameters.AddWithValue("@MsgResposta", Left(m_MensagemErro, 250))
            mCmd.Parameters.AddWithValue("@ControloUser", "" & m_UserApp)

            ' Zero rows updated means no DocumentoEnvio row exists yet; one is inserted with Envio
            ' 0 and Reenvio 0.
            If mCmd.ExecuteNonQuery() = 0 Then
                sSQL = "INSERT INTO DocumentoEnvio ( IdDocumento, Envio, ReEnvio, Resposta, " &
                        " MsgResposta,  ControloUser, Registo, Controlodata, DtHrEnvio) " &
                        "VALUES ( " & m_DocID.ToString & ", " &
                                    IIf(nResposta = 0, "1", "0") &
                                    ", 0 " &
                                    ", " & nResposta.ToString &
                                    ", @MsgResposta" & ", @ControloUser" & ", CONVERT(NVARCHAR(10), getdate(), 120), CONVERT(NVARCHAR(10), getdate(), 120) " &
                                    ", CONVERT(NVARCHAR(5), Getdate(), 108) " &
                                    " )"
                mCmd.CommandText = sSQL
                mCmd.CommandType = CommandType.Text
                mCmd.ExecuteNonQuery()
            End If


            ' *************************************************************************************************
            ' Regista a tentativa de envio.
            ' *************************************************************************************************
            sSQL = "INSERT INTO DocumentoEnvioE ( IdDocumento, Resposta, " &
                    " MsgResposta,  ControloUser, ControloDtHr) " &
                    "VALUES ( " & m_DocID.ToString & ", " & nResposta.ToString &
                                ", @MsgResposta" & ", @ControloUser" & ", CONVERT(NVARCHAR(19), Getdate(), 120)  )"

            ' Each completed call adds two rows to DocumentoEnvioE: this pending mark and the
            ' final result.
            mCmd.CommandText = sSQL
            mCmd.CommandType = CommandType.Text
            mCmd.ExecuteNonQuery()


            ' ***** 
            ' ** ENCRIPTAR A PASSWORD
            ' ***** 
            m_MensagemErro = ""

            '' ** (0) ** PREPARA AS CREDENCIAIS ******************************
            If EncryptAT() Then

                ' Needs m_Conn open and the encrypted fields just filled by EncryptAT.
                lcXML = GerarMensagemXmlString()
                m_XMLMsg = lcXML

                If Not m_ErroGrave And Not m_ErroNoDocumento Then

                    Dim parsedDoc As New XmlDocument
                    parsedDoc.XmlResolver = Nothing
                    Dim sReader As TextReader = New StringReader(lcXML)

                    ' Loading XML
                    Try
                        ' The request is parsed only to be saved as the S file; if parsing or
                        ' saving fails the failure is ignored and the send goes on.
                        parsedDoc.Load(sReader)
                    Catch ex As Exception

                    End Try
                    Try
                        parsedDoc.Save(m_FileEnvio)

                    Catch ex As Exception
                    End Try

                    Try
                        '<<++ Access to AT Webservice
                        nPasso = 1
                        lcRes = PrepararSendMsg(lcXML)
                        nPasso = 2
                        m_XMLResp = lcRes
                        nPasso = 3
                        sReader = New StringReader(lcRes)
                        nPasso = 4
                        Try
                            ' When the reply is not well-formed XML, such as error text from
                            ' PrepararSendMsg, the raw text is written to the R file instead.
                            parsedDoc.Load(sReader)
                            nPasso = 5
                            parsedDoc.Save(m_FileResposta)
                        Catch ex As Exception
                            Dim TextFile As New System.IO.StreamWriter(m_FileResposta)
                            TextFile.Write(m_XMLResp)
                            TextFile.Close()
                        End Try

                        nPasso = 6
                        ' Skipped after a transport error, so m_ReturnCode stays empty until it is
                        ' replaced below by m_ErroNumero.
                        If Not m_ErroGrave Then MostraResposta(m_FileResposta)

                    Catch ex As Exception
                        ' Only the first failure is recorded; an earlier grave error keeps its own
                        ' code and message.
                        If Not m_ErroGrave Then
                            m_ErroNumero = -105
                            m_MensagemErro = "FALHA AO LER A RESPOSTA (" & nPasso.ToString & "): " & ex.Message
                            m_ErroGrave = True
                        End If
                    End Try

                End If
            End If

            ' Any error makes the stored code the local negative number, e.g. -101 after an HTTP
            ' error status.
            If m_ErroGrave Or m_ErroNoDocumento Then m_ReturnCode = m_ErroNumero.ToString

            ' Val takes the leading number of the code; nResposta 0 is what sets Envio to 1 in the
            ' writes below.
            nResposta = Val(m_ReturnCode)

            If m_UsoParaTeste Then m_MensagemErro = "TESTE DE ENVIO:" & m_MensagemErro
            ' *************************************************************************************************
            ' Verifica se já existe.
            ' *************************************************************************************************
            sSQL = "UPDATE DocumentoEnvio " &
                    " SET Envio = " & IIf(nResposta = 0, "1", "Envio") &
                        ", Reenvio = Reenvio + 1" &
                        ", Resposta = " & nResposta.ToString &
                        ", MsgResposta = @MsgResposta"

            ' AtDocCodeID is updated only when a code came back, so a failed resend keeps the code
            ' stored earlier.
            If Me.m_CodigoAT.Length > 0 Then
                sSQL = sSQL & ", AtDocCodeID = @AtDocCodeID "
            End If

            sSQL = sSQL & ", ControloUser = @ControloUser" &
                        ", ControloData = CONVERT(NVARCHAR(10), getdate(), 120) " &
                        ", DtHrEnvio = CONVERT(NVARCHAR(5), Getdate(), 108) "
            sSQL = sSQL & " WHERE IdDocumento = " & m_DocID.ToString

            mCmd.CommandText = sSQL
            mCmd.CommandType = CommandType.Text
            mCmd.Parameters.Clear()
            ' Apostrophes are replaced by CvTextoSQL before the text is cut to its first 250
            ' characters.
            mCmd.Parameters.AddWithValue("@MsgResposta", Left(CvTextoSQL(m_MensagemErro), 250))
            mCmd.Parameters.AddWithValue("@AtDocCodeID", "" & Me.m_CodigoAT)
            mCmd.Parameters.AddWithValue("@ControloUser", "" & m_UserApp)

            ' As in the pending step, a missing row is inserted, now also carrying the returned
            ' code.
            If mCmd.ExecuteNonQuery() = 0 Then
                sSQL = "INSERT INTO DocumentoEnvio ( IdDocumento, Envio, ReEnvio, Resposta, " &
                        " MsgResposta, AtDocCodeID,  ControloUser, Registo, Controlodata, DtHrEnvio) " &
                        "VALUES ( " & m_DocID.ToString & ", " &
                                    IIf(nResposta = 0, "1", "0") &
                                    ", 0 " &
                                    ", " & nResposta.ToString &
                                    ", @MsgResposta" & ", @AtDocCodeID" & ", @ControloUser" & ", CONVERT(NVARCHAR(10), getdate(), 120), CONVERT(NVARCHAR(10), getdate(), 120) " &
                                    ", CONVERT(NVARCHAR(5), Getdate(), 108) " &
                                    " )"
                mCmd.CommandText = sSQL
                mCmd.CommandType = CommandType.Text
                mCmd.ExecuteNonQuery()
            End If


            ' *************************************************************************************************
            ' Regista o resultado do envio.
            ' *************************************************************************************************
            sSQL = "INSERT INTO DocumentoEnvioE ( IdDocumento, Resposta, " &
                    " MsgResposta, AtDocCodeID,  ControloUser, ControloDtHr) " &
                    "VALUES ( " & m_DocID.ToString & ", " & nResposta.ToString &
                                ", @MsgResposta" & ", @AtDocCodeID" & ", @ControloUser" & ", CONVERT(NVARCHAR(19), Getdate(), 120)  )"

            ' Appends the result row beside the pending row written before the send.
            mCmd.CommandText = sSQL
            mCmd.CommandType = CommandType.Text
            mCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' m_ErroNumero is left as it was; if this happens before the result writes, the tables
            ' keep the pending -900 mark.
            m_ErroGrave = True
            m_MensagemErro = "ROTINA DE ENVIO DE DADOS:" & ex.Message
        Finally
            ' The connection is closed in every path, so GerarMensagemXmlString cannot run after
            ' this without a new EnviarDados call.
            If m_Conn IsNot Nothing Then m_Conn.Close()
        End Try

        Return Not m_ErroGrave

    End Function

    ''' <summary>
    ''' Replaces each straight apostrophe with an acute accent, so "it's" becomes "it´s".
    ''' </summary>
    Private Function CvTextoSQL(s As String) As String
        s = s.Replace("'", "´")
        Return s
    End Function

End Class
