Imports System.IO
Imports Xunit

Public Class ClsReadTests

    ''' <summary>
    ''' Makes a fresh random folder under the temp path. With no lines it writes no SAFTv4.txt,
    ''' which is how the missing-file test gets its case. The folders are left behind.
    ''' </summary>
    Private Function PastaCom(ParamArray Linhas() As String) As String
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sPasta)
        If Linhas.Length > 0 Then File.WriteAllLines(Path.Combine(sPasta, "SAFTv4.txt"), Linhas)
        Return sPasta
    End Function

    <Fact>
    Public Sub SemFicheiroDevolveErroAoAbrir()
        Dim Ler As New ClsRead(PastaCom(), "chave")
        Assert.False(Ler.ReadFile())
        Assert.StartsWith("ERRO AO ABRIR SAFTv4.txt >", Ler.Mensagem)
    End Sub

    <Fact>
    Public Sub CodigoQueNaoConfereRecusaOsValores()
        ' Each line is a two-digit key, "=", a ten-character code and the value. This code does
        ' not match under "chave", so the line is refused.
        Dim Ler As New ClsRead(PastaCom("01=0000000000 Empresa Lda"), "chave")
        Assert.False(Ler.ReadFile())
        Assert.Equal("Valores da Empresa Inválidos.", Ler.Mensagem)
        ' The refused line must leave Empresa empty, so a rejected value is never half-applied.
        Assert.Equal("", Ler.Empresa)
    End Sub

    <Fact>
    Public Sub SempreAceitaCadaLinhaEPassaAsOutras()
        Dim Ler As New ClsRead(PastaCom("01=0000000000 Empresa Lda", "02=0000000000 Rua Direita 1",
                                        "03=0000000000 Lisboa", "04=0000000000 1000-001", "05=0000000000 999999990",
                                        "06=0000000000 Porto", "07=0000000000 123", "linha sem igual na posição 2", "", "x",
                                        "08=0000000000 2Loja", "42=0000000000 desconhecido", "99=0000000000 2024"), "chave")
        ' With Sempre the zero codes pass. Lines without "=" at the third character, empty lines
        ' and the unknown key 42 are skipped without failing the read.
        Ler.Sempre = True
        Assert.True(Ler.ReadFile())
        ' The "08" value "2Loja" splits into TipoSistema "2" and Estabelecimento "Loja"; 99 gives
        ' AnoCTB. CPostal is only checked by prefix.
        Assert.Equal("Empresa Lda|Rua Direita 1|Lisboa|999999990|Porto|123|Loja|2|2024",
                     String.Join("|", Ler.Empresa, Ler.Morada, Ler.Cidade, Ler.NIF, Ler.CSCity, Ler.CSNumero,
                                 Ler.Estabelecimento, Ler.TipoSistema, Ler.AnoCTB))
        Assert.StartsWith("1000-001", Ler.CPostal)
    End Sub

End Class
