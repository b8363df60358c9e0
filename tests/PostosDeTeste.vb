Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server and AT web-service stand-ins (stubs/) for the tests that run EnvioGT.exe as
''' the management program does, from the tests' folder, where tests/run.sh put the certificates.
''' </summary>
Public Class PostosDeTeste
    Implements IDisposable

    ''' <summary>
    ''' The folder of the assembly holding ClsEnvio. EnvioGT.exe runs from here (Enviar), and the
    ''' tests read the S and R files it leaves here.
    ''' </summary>
    Public ReadOnly Pasta As String = Path.GetDirectoryName(GetType(ClsEnvio).Assembly.Location)
    Private ReadOnly m_Raiz As String = Pasta
    Private m_Sql As Process, m_AT As Process

    Sub New()
        ' Climbs parent folders until one holds "stubs", so the tests must run from inside the
        ' source tree.
        Do Until Directory.Exists(Path.Combine(m_Raiz, "stubs"))
            m_Raiz = Path.GetDirectoryName(m_Raiz)
        Loop
        File.WriteAllText(Path.Combine(Pasta, "EnvioGT.exe.config"),
            "<configuration><appSettings><add key=""ServidorWebServiceAT"" value=""localhost"" /></appSettings></configuration>")
        ' The SQLite file has a random name under the temp path, so each fixture starts with an
        ' empty database built by EnvioGT.sql. The login envio/segredo and the base Gestao match
        ' the connection strings used by Sql and by the tests.
        m_Sql = Iniciar(1433, "sql", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), "envio", "segredo", "Gestao",
                        Path.Combine(m_Raiz, "src", "EnvioGT.sql"))
        IniciarAT()
        Sql("INSERT INTO Config VALUES (@p0, @p1, @p2, @p3)", 2, "Transportes Exemplo Lda", "Rua do Ouro 10", "1100-060 Lisboa")
        Sql("INSERT INTO TipoDocumento VALUES (@p0, @p1), (@p2, @p3)", 1, 13, 2, 99)
    End Sub

    Public Sub IniciarAT()
        m_AT = Iniciar(701, "at", Path.Combine(m_Raiz, "stubs", "certs"), "999999990", "1", "senhaws")
    End Sub

    Public Sub PararAT()
        ' Waits for the exit so the port is closed before the next send, which must then fail to
        ' connect.
        m_AT.Kill()
        m_AT.WaitForExit()
    End Sub

    Private Function Iniciar(Porta As Integer, ParamArray Args() As String) As Process
        Dim p = Process.Start(New ProcessStartInfo("dotnet", String.Join(" ", {Path.Combine(m_Raiz, "stubs", "bin", "Release", "net10.0", "StandIns.dll")}.Concat(Args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
        For i = 1 To 150
            Try
                Using c As New TcpClient("127.0.0.1", Porta)
                End Using
                Return p
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Throw New TimeoutException("StandIns " & Args(0) & " não arrancou.")
    End Function

    ''' <summary>Runs SQL through the SQL Server stand-in with @p0, @p1... as text; the first row's columns joined by "|", or Nothing.</summary>
    Public Function Sql(Texto As String, ParamArray Valores() As Object) As String
        Using Cn As New SqlConnection("Server=127.0.0.1;Database=Gestao;User Id=envio;Password=segredo"), Cmd As New SqlCommand(Texto, Cn)
            For i = 0 To Valores.Length - 1
                Cmd.Parameters.AddWithValue("@p" & i, CStr(Valores(i)))
            Next
            Cn.Open()
            Using Dr = Cmd.ExecuteReader()
                If Not Dr.Read() Then Return Nothing
                Return String.Join("|", Enumerable.Range(0, Dr.FieldCount).Select(Function(i) Dr.GetValue(i).ToString()))
            End Using
        End Using
    End Function

    ''' <summary>A transport document to Porto; its lines: Parafusos, a text-only line, Porcas.</summary>
    Public Sub Documento(Id As Integer, Optional Tipo As Integer = 1, Optional Meio As String = "00-AA-00", Optional Facturado As Integer = 1, Optional ComLinhas As Boolean = True)
        ' The 19 values are positional and must follow the column order of Documento in
        ' EnvioGT.sql. Tipo, Meio and Facturado let a test break one rule at a time.
        Sql("INSERT INTO Documento VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18)",
            Id, Tipo, "GT A/" & Id, "ABCD1234-" & Id, "Silva & Filhos", "Rua Nova 5", "4000-001 Porto", "500 000 000", "Lisboa", "Porto",
            "2026-12-16", "09:30", "2026-12-16", "18:00", "2026-12-16", Meio, Facturado, 0, 1)
        If ComLinhas Then
            For Each l In {New Object() {1, 7, "Parafusos", 4, "UN", 10}, New Object() {2, 0, "em caixas de 100", 0, "", 0}, New Object() {3, 8, "Porcas", 2, "UN", 3}}
                ' Line ids are Id * 10 plus the line number, so document 20 gets 201, 202 and 203.
                ' The middle line has quantity 0 and no unit, making it text only.
                Sql("INSERT INTO LinhaDocumento VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", Id * 10 + l(0), Id, l(0), l(1), l(2), l(3), l(4), l(5), 0)
            Next
        End If
    End Sub

    ''' <summary>Runs EnvioGT.exe with the 12 arguments of the management program and waits for it.</summary>
    Public Sub Enviar(DocID As Integer, Operacao As Integer, SenhaWS As String, Utilizador As String, Optional SenhaBD As String = "xxxxsegredo")
        ' The arguments keep the management program's order: database password fifth, then
        ' operation, document id, WS password and user. A run that exceeds 120 s is killed and
        ' fails the test.
        Using p = Process.Start(New ProcessStartInfo("mono", String.Join(" ", """" & Path.Combine(Pasta, "EnvioGT.exe") & """", "v25.WSGT.AT", "127.0.0.1",
                "Gestao", "envio", SenhaBD, "15", "999999990", Operacao, DocID, "1", SenhaWS, Utilizador)) With {.UseShellExecute = False})
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("EnvioGT.exe não terminou.")
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {m_Sql, m_AT}
            ' m_AT is the latest process IniciarAT started. One already killed by PararAT reports
            ' HasExited and is skipped.
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

End Class
