' Starts one of the stand-ins that EnvioGT needs here, where neither SQL Server nor the tax
' authority's web service can be had: "sql" (ServidorSql.vb) or "at" (ServicoAT.vb).
Module Programa

    Sub Main(Args As String())
        If Args.Length >= 5 AndAlso Args(0) = "sql" Then
            Call New ServidorSql(Args(1), Args(2), Args(3), Args(4)).Servir(Args.Skip(5))
        ElseIf Args.Length = 5 AndAlso Args(0) = "at" Then
            Call New ServicoAT(Args(1), Args(2), Args(3), Args(4)).Servir()
        Else
            Console.Error.WriteLine("Uso: StandIns sql BASE.db LOGIN SENHA BASEDADOS [FICHEIRO.sql ...]")
            Console.Error.WriteLine("     StandIns at PASTA_CERTIFICADOS NIF UTILIZADOR SENHA")
            Environment.Exit(2)
        End If
    End Sub

End Module
