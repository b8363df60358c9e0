Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class FrmMsgTests

    ' In-process, Application.StartupPath is the runner's folder: the form looks for the files there.
    <Fact>
    Public Sub MostraPedidoERespostaOuOsTextosSubstitutos()
        ' Id 9001 has only a request file and 9002 only a response file. Each form therefore shows
        ' one file's text and one substitute text.
        Dim sEnvio As String = Path.Combine(Application.StartupPath, "S9001.xml")
        Dim sResposta As String = Path.Combine(Application.StartupPath, "R9002.xml")
        File.WriteAllText(sEnvio, "<pedido>9001</pedido>")
        File.WriteAllText(sResposta, "<resposta>9002</resposta>")
        Try
            Using frm As New frmMsg("9001")
                ' Trim allows for whitespace the form may put around the file's text.
                Assert.Equal("<pedido>9001</pedido>", frm.Controls("eMsg").Text.Trim())
                Assert.Equal("Documento s/ resposta", frm.Controls("eResp").Text)
            End Using
            Using frm As New frmMsg("9002")
                Assert.Equal("Documento s/ informação de Envio", frm.Controls("eMsg").Text)
                Assert.Equal("<resposta>9002</resposta>", frm.Controls("eResp").Text.Trim())
            End Using
        Finally
            ' Files written into the runner's folder are removed even on failure, so later runs
            ' start without them.
            File.Delete(sEnvio)
            File.Delete(sResposta)
        End Try
    End Sub

End Class
