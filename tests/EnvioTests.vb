Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>EnvioGT.exe run as the management program runs it, against the stand-ins.</summary>
Public Class EnvioTests
    Implements IClassFixture(Of PostosDeTeste)

    ''' <summary>
    ''' xUnit shares one fixture across the class, so one database serves every test. Each test uses
    ''' its own document ids (10, 20, 30…) so rows never collide.
    ''' </summary>
    Private ReadOnly P As PostosDeTeste

    Sub New(Postos As PostosDeTeste)
        P = Postos
    End Sub

    Private Function Ficheiro(Nome As String) As String
        Return Path.Combine(P.Pasta, Nome)
    End Function

    <Fact>
    Public Sub TentativaRegistadaSoComASenhaDoArgumento()
        P.Documento(10)
        ' Given "segredo" itself, no DocumentoEnvioE row appears. Only the default "xxxxsegredo"
        ' of P.Enviar yields the -900 "Aguardar Envio" row for UTIL.
        P.Enviar(10, 1, "senhaws", "UTIL", "segredo")
        Assert.Null(P.Sql("SELECT * FROM DocumentoEnvioE WHERE IdDocumento = @p0", 10))
        P.Enviar(10, 1, "senhaws", "UTIL")
        Assert.Equal("-900|Aguardar Envio|UTIL", P.Sql("SELECT Resposta, MsgResposta, ControloUser FROM DocumentoEnvioE WHERE IdDocumento = @p0 AND Resposta = @p1", 10, -900))
    End Sub

    <Fact>
    Public Sub EnvioDeTesteRegistaOCodigoATEGuardaOsFicheirosSoParaACSS()
        P.Documento(20)
        P.Enviar(20, 1, "senhaws", "ACSS")
        Dim CodigoAT = Regex.Match(File.ReadAllText(Ficheiro("R20.xml")), "<ATDocCodeID>(\w+)</ATDocCodeID>").Groups(1).Value
        Assert.NotEqual("", CodigoAT)
        Assert.Equal("1|0|" & CodigoAT, P.Sql("SELECT Envio, Resposta, AtDocCodeID FROM DocumentoEnvio WHERE IdDocumento = @p0", 20))
        Dim Pedido = File.ReadAllText(Ficheiro("S20.xml"))
        Assert.Contains("<MovementType>GT</MovementType>", Pedido)
        ' Documento stores "Silva & Filhos", so this checks the request escapes the ampersand.
        Assert.Contains("<CustomerName>Silva &amp; Filhos</CustomerName>", Pedido)
        ' Three lines exist, but the text-only middle one (quantity 0) has no Line element of its
        ' own. Its text follows "Parafusos" in that product description, hence the \s+ in the
        ' pattern.
        Assert.Equal(2, Regex.Matches(Pedido, "<Line>").Count)
        Assert.Matches("<ProductDescription>Parafusos\s+em caixas de 100</ProductDescription>", Pedido)

        P.Documento(21)
        ' A pre-existing EVWS_21.txt must also be gone after a UTIL send, together with the S and
        ' R files.
        File.WriteAllText(Ficheiro("EVWS_21.txt"), "")
        P.Enviar(21, 1, "senhaws", "UTIL")
        Assert.Equal("1|0", P.Sql("SELECT Envio, Resposta FROM DocumentoEnvio WHERE IdDocumento = @p0", 21))
        Assert.False(File.Exists(Ficheiro("S21.xml")) Or File.Exists(Ficheiro("R21.xml")) Or File.Exists(Ficheiro("EVWS_21.txt")))
    End Sub

    ' The stand-in's port 401 takes only the production client certificate.
    <Fact>
    Public Sub OperacaoQueNaoETesteUsaAPortaEOCertificadoDeProducao()
        P.Documento(30)
        P.Enviar(30, 2, "senhaws", "UTIL")
        Assert.Equal("1|0|Documento registado com sucesso.", P.Sql("SELECT Envio, Resposta, MsgResposta FROM DocumentoEnvio WHERE IdDocumento = @p0", 30))
    End Sub

    <Fact>
    Public Sub DocumentoRecusadoAntesDoEnvio()
        P.Documento(40, Facturado:=0)
        P.Documento(41, Tipo:=2)
        P.Documento(42, Meio:="")
        P.Documento(43, ComLinhas:=False)
        For Each Caso In {(40, "Documento em aberto!"), (41, "Tipo de Documento inválido!"), (42, "Documento sem meio de expedição!"), (43, "sem linhas!")}
            P.Enviar(Caso.Item1, 1, "senhaws", "ACSS")
            Assert.Equal("0|-106|TESTE DE ENVIO:Documento ID= " & Caso.Item1 & " " & Caso.Item2,
                         P.Sql("SELECT Envio, Resposta, MsgResposta FROM DocumentoEnvio WHERE IdDocumento = @p0", Caso.Item1))
            Assert.False(File.Exists(Ficheiro("R" & Caso.Item1 & ".xml")))
        Next
    End Sub

    ' In-process, without the AT key beside the runner: each send records -106, through a pool of one connection.
    <Fact>
    Public Sub CadaEnvioDevolveALigacao()
        P.Documento(60)
        ' Max Pool Size=1 with a 3-second timeout means Segundo can open a connection only if
        ' Primeiro gave its own back. Otherwise Segundo's open times out.
        Dim sLigacao = "Server=127.0.0.1;Database=Gestao;User Id=envio;Password=segredo;Max Pool Size=1;Connect Timeout=3"
        Dim Primeiro As New ClsEnvio(sLigacao, "999999990", 1, 60, "1", "senhaws", "UTIL", True)
        Dim Segundo As New ClsEnvio(sLigacao, "999999990", 1, 60, "1", "senhaws", "UTIL", True)
        Primeiro.EnviarDados()
        Segundo.EnviarDados()
        Assert.StartsWith("TESTE DE ENVIO:FALHA NA ENCRIPTAÇÃO", Segundo.Mensagem)
        Assert.Equal("3|-106", P.Sql("SELECT Reenvio, Resposta FROM DocumentoEnvio WHERE IdDocumento = @p0", 60))
        ' Keeps Primeiro reachable until now, so a finalizer cannot free its connection early and
        ' hide a leak.
        GC.KeepAlive(Primeiro)
    End Sub

    <Fact>
    Public Sub ErrosDaWebFicamRegistados()
        P.Documento(50)
        P.Enviar(50, 1, "errada", "UTIL")
        Assert.Equal("-101", P.Sql("SELECT Resposta FROM DocumentoEnvio WHERE IdDocumento = @p0", 50))
        P.PararAT()
        Try
            P.Enviar(50, 1, "senhaws", "UTIL")
            Assert.Equal("-102", P.Sql("SELECT Resposta FROM DocumentoEnvio WHERE IdDocumento = @p0", 50))
        Finally
            P.IniciarAT()
        End Try
    End Sub

End Class
