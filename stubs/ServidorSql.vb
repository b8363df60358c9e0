' SQL Server stand-in: listens on 127.0.0.1:1433 and speaks the TDS 7.4 that Mono's
' System.Data.SqlClient speaks (PRELOGIN without encryption, LOGIN7, SQL batches and RPC
' sp_executesql with NVARCHAR parameters), and hands the SQL to SQLite in one database file.
' It knows one login, password and database, sends every column as NVARCHAR text in the invariant
' culture, and adds the T-SQL that EnvioGT uses and SQLite lacks: ISNULL, GETDATE() and
' CONVERT(NVARCHAR(n), date, 120 or 108).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class ServidorSql

    ''' <summary>
    ''' Each client gets its own SQLite connection from Atender, but every statement runs under the
    ''' one shared Trinco lock in Executar.
    ''' </summary>
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As UShort = &H1, DONE_ERROR As UShort = &H2, DONE_COUNT As UShort = &H10
    Private Shared ReadOnly Colacao As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Trinco As New Object

    Private ReadOnly m_Base As String, m_Login As String, m_Senha As String, m_BaseDados As String

    Sub New(Base As String, Login As String, Senha As String, BaseDados As String)
        m_Base = Base
        m_Login = Login
        m_Senha = Senha
        m_BaseDados = BaseDados
    End Sub

    ''' <summary>Runs the SQL files in their order, then serves clients until the process ends.</summary>
    Public Sub Servir(Ficheiros As IEnumerable(Of String))
        Using Ligacao = Abrir(), Cmd = Ligacao.CreateCommand()
            For Each Ficheiro In Ficheiros
                Try
                    Cmd.CommandText = Traduzir(File.ReadAllText(Ficheiro))
                    Cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Console.Error.WriteLine(Ficheiro & ": " & ex.Message)
                End Try
            Next
        End Using
        Dim Escuta As New TcpListener(IPAddress.Loopback, 1433)
        Escuta.Start()
        Console.WriteLine("SQL Server (stand-in) em 127.0.0.1:1433, base " & m_BaseDados & " em " & m_Base)
        Do
            Dim Cliente = Escuta.AcceptTcpClient()
            Task.Run(Sub() Atender(Cliente))
        Loop
    End Sub

    Private Function Abrir() As SqliteConnection
        Dim Ligacao As New SqliteConnection("Data Source=" & m_Base)
        Ligacao.Open()
        Ligacao.CreateFunction("TSQL_CONVERT",
            Function(n As Integer, Data As String, Estilo As Integer) As String
                ' Only style 108 has its own layout: any other style number gives the style-120
                ' layout. SQL Server gives each style its own format, so CONVERT(NVARCHAR(10), d,
                ' 103) yields "yyyy-MM-dd" here.
                Dim s = DateTime.Parse(Data, CultureInfo.InvariantCulture).ToString(If(Estilo = 108, "HH:mm:ss", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
                Return s.Substring(0, Math.Min(n, s.Length))
            End Function)
        Return Ligacao
    End Function

    Private Shared Function Traduzir(Sql As String) As String
        Sql = Regex.Replace(Sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' SQLite's DATETIME gives whole seconds as text, while SQL Server's GETDATE returns a
        ' datetime with fractions of a second.
        Sql = Regex.Replace(Sql, "\bGETDATE\s*\(\s*\)", "DATETIME('now', 'localtime')", RegexOptions.IgnoreCase)
        ' The rewrites are plain regex replacements, so they also change matching text inside
        ' string literals, which SQL Server would leave alone.
        Return Regex.Replace(Sql, "\bCONVERT\s*\(\s*NVARCHAR\s*\(\s*(\d+)\s*\)\s*,", "TSQL_CONVERT($1,", RegexOptions.IgnoreCase)
    End Function

    Private Sub Atender(Cliente As TcpClient)
        Dim Tamanho As Integer = 4096
        Try
            Using Fluxo = Cliente.GetStream(), Ligacao = Abrir()
                Do
                    Dim Tipo As Byte
                    Dim Msg = LerMensagem(Fluxo, Tipo)
                    If Msg Is Nothing Then Exit Do
                    Dim Resposta As New MemoryStream
                    Dim w As New BinaryWriter(Resposta, Encoding.Unicode)
                    Dim Continuar As Boolean = True
                    Select Case Tipo
                        Case &H12 ' PRELOGIN: version, no encryption, instance, thread id, MARS
                            w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                16, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                        Case &H10
                            Continuar = Entrar(Msg, w, Tamanho)
                        Case &H1
                            Dim Inicio = BitConverter.ToInt32(Msg, 0)
                            Executar(Ligacao, Encoding.Unicode.GetString(Msg, Inicio, Msg.Length - Inicio), New List(Of SqliteParameter), w, False)
                        Case &H3
                            Rpc(Ligacao, Msg, w)
                        Case Else
                            Continuar = False
                    End Select
                    Enviar(Fluxo, Resposta.ToArray(), Tamanho)
                    If Not Continuar Then Exit Do
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    ''' <summary>One message, packet after packet until the end-of-message status; Nothing when the client has gone.</summary>
    Private Shared Function LerMensagem(Fluxo As Stream, ByRef Tipo As Byte) As Byte()
        Dim Msg As New MemoryStream
        Dim Cabecalho(7) As Byte
        Do
            If Not LerTudo(Fluxo, Cabecalho) Then Return Nothing
            Tipo = Cabecalho(0)
            Dim Corpo(Cabecalho(2) * 256 + Cabecalho(3) - 9) As Byte
            If Not LerTudo(Fluxo, Corpo) Then Return Nothing
            Msg.Write(Corpo, 0, Corpo.Length)
            If (Cabecalho(1) And 1) = 1 Then Return Msg.ToArray()
        Loop
    End Function

    Private Shared Function LerTudo(Fluxo As Stream, Dados As Byte()) As Boolean
        Dim Lidos As Integer = 0
        While Lidos < Dados.Length
            Dim n = Fluxo.Read(Dados, Lidos, Dados.Length - Lidos)
            If n = 0 Then Return False
            Lidos += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of the size the client asked for.</summary>
    Private Shared Sub Enviar(Fluxo As Stream, Dados As Byte(), Tamanho As Integer)
        Dim Pos As Integer = 0, Numero As Byte = 1
        Do
            Dim n = Math.Min(Tamanho - 8, Dados.Length - Pos)
            Dim Ultimo = Pos + n >= Dados.Length
            Fluxo.Write(New Byte() {4, If(Ultimo, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 51, Numero, 0}, 0, 8)
            Fluxo.Write(Dados, Pos, n)
            Pos += n
            Numero = CByte((Numero + 1) And &HFF)
            If Ultimo Then Exit Do
        Loop
    End Sub

    ''' <summary>LOGIN7: checks the login, password and database; True when the client may go on.</summary>
    Private Function Entrar(Msg As Byte(), w As BinaryWriter, ByRef Tamanho As Integer) As Boolean
        Dim Utilizador = Campo(Msg, 40), BaseDados = Campo(Msg, 68)
        Dim Senha(BitConverter.ToUInt16(Msg, 46) * 2 - 1) As Byte
        For i = 0 To Senha.Length - 1
            Dim b = Msg(BitConverter.ToUInt16(Msg, 44) + i) Xor &HA5
            Senha(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        If Utilizador <> m_Login OrElse Encoding.Unicode.GetString(Senha) <> m_Senha OrElse
           Not String.Equals(BaseDados, m_BaseDados, StringComparison.OrdinalIgnoreCase) Then
            Erro(w, 18456, 14, "Login failed for user '" & Utilizador & "'.")
            Fim(w, DONE, DONE_ERROR, 0, 0)
            Return False
        End If
        Dim Pedido = BitConverter.ToInt32(Msg, 8), Antes = Tamanho
        Token(w, &HE3, Sub(e)
                           e.Write(CByte(1)) : BVarChar(e, m_BaseDados) : BVarChar(e, "master")
                       End Sub)
        Token(w, &HE3, Sub(e)
                           e.Write(New Byte() {7, 5}) : e.Write(Colacao) : e.Write(CByte(0))
                       End Sub)
        Token(w, &HE3, Sub(e)
                           e.Write(CByte(4)) : BVarChar(e, Pedido.ToString()) : BVarChar(e, Antes.ToString())
                       End Sub)
        Token(w, &HAD, Sub(e)
                           e.Write(New Byte() {1, &H74, 0, 0, 4})
                           BVarChar(e, "Microsoft SQL Server")
                           e.Write(New Byte() {16, 0, 7, &HD0})
                       End Sub)
        Fim(w, DONE, 0, 0, 0)
        Tamanho = Pedido
        Return True
    End Function

    Private Shared Function Campo(Msg As Byte(), Pos As Integer) As String
        Return Encoding.Unicode.GetString(Msg, BitConverter.ToUInt16(Msg, Pos), BitConverter.ToUInt16(Msg, Pos + 2) * 2)
    End Function

    ''' <summary>RPC sp_executesql: the statement, its declarations, then the NVARCHAR values.</summary>
    Private Sub Rpc(Ligacao As SqliteConnection, Msg As Byte(), w As BinaryWriter)
        Dim Pos = BitConverter.ToInt32(Msg, 0)
        Dim Nome = BitConverter.ToUInt16(Msg, Pos)
        Dim Procedimento As String
        If Nome = &HFFFF Then
            Procedimento = If(BitConverter.ToUInt16(Msg, Pos + 2) = 10, "sp_executesql", "")
            Pos += 6
        Else
            Procedimento = Encoding.Unicode.GetString(Msg, Pos + 2, Nome * 2)
            Pos += 4 + Nome * 2
        End If
        Dim Valores As New List(Of SqliteParameter)
        Try
            ' Any name other than sp_executesql gets error 2812. SQL Server raises that error only
            ' for a procedure that does not exist.
            If Procedimento.ToLowerInvariant() <> "sp_executesql" Then Throw New NotSupportedException("Could not find stored procedure '" & Procedimento & "'.")
            While Pos < Msg.Length
                Dim Parametro = Encoding.Unicode.GetString(Msg, Pos + 1, Msg(Pos) * 2)
                Pos += 1 + Msg(Pos) * 2 + 1
                If Msg(Pos) <> &HE7 OrElse BitConverter.ToUInt16(Msg, Pos + 1) = &HFFFF Then Throw New NotSupportedException("Only NVARCHAR(n) parameters are supported.")
                Dim n = BitConverter.ToUInt16(Msg, Pos + 8)
                Pos += 10
                Valores.Add(New SqliteParameter(Parametro, If(n = &HFFFF, CObj(DBNull.Value), Encoding.Unicode.GetString(Msg, Pos, n))))
                If n <> &HFFFF Then Pos += n
            End While
        Catch ex As Exception
            Erro(w, 2812, 16, ex.Message)
            Fim(w, DONEPROC, DONE_ERROR, 0, 0)
            Return
        End Try
        ' The statement is the first value. The second value, the declarations, is skipped, so
        ' every value binds by name as text. SQL Server would convert each value to its declared
        ' type.
        If Executar(Ligacao, CStr(Valores(0).Value), Valores.Skip(2).ToList(), w, True) Then
            w.Write(CByte(&H79)) : w.Write(0)
            Fim(w, DONEPROC, 0, 0, 0)
        End If
    End Sub

    ''' <summary>Runs the SQL on SQLite and writes its result sets and counts; an error as an error token.</summary>
    Private Function Executar(Ligacao As SqliteConnection, Sql As String, Parametros As List(Of SqliteParameter), w As BinaryWriter, EmRpc As Boolean) As Boolean
        Dim Final = If(EmRpc, DONEINPROC, DONE)
        Dim Parte As New MemoryStream
        Dim p As New BinaryWriter(Parte, Encoding.Unicode)
        Try
            ' Statements from all clients run one at a time here, unlike separate SQL Server
            ' sessions, which run concurrently.
            SyncLock Trinco
                Using Cmd = Ligacao.CreateCommand()
                    Cmd.CommandText = Traduzir(Sql)
                    Cmd.Parameters.AddRange(Parametros)
                    Using Ler = Cmd.ExecuteReader()
                        Do
                            If Ler.FieldCount > 0 Then
                                p.Write(CByte(&H81)) : p.Write(CUShort(Ler.FieldCount))
                                For i = 0 To Ler.FieldCount - 1
                                    p.Write(0) : p.Write(CUShort(1)) : p.Write(CByte(&HE7)) : p.Write(CUShort(8000)) : p.Write(Colacao)
                                    BVarChar(p, Ler.GetName(i))
                                Next
                                Dim Linhas As Long = 0
                                While Ler.Read()
                                    p.Write(CByte(&HD1))
                                    For i = 0 To Ler.FieldCount - 1
                                        If Ler.IsDBNull(i) Then
                                            p.Write(UShort.MaxValue)
                                        Else
                                            Dim Texto = Encoding.Unicode.GetBytes(Convert.ToString(Ler.GetValue(i), CultureInfo.InvariantCulture))
                                            ' A value longer than 8000 bytes (4000 UTF-16
                                            ' characters) is cut off. SQL Server would send it
                                            ' whole.
                                            p.Write(CUShort(Math.Min(Texto.Length, 8000))) : p.Write(Texto, 0, Math.Min(Texto.Length, 8000))
                                        End If
                                    Next
                                    Linhas += 1
                                End While
                                Fim(p, Final, DONE_MORE Or DONE_COUNT, &HC1, Linhas)
                            End If
                        Loop While Ler.NextResult()
                        Fim(p, Final, If(Ler.RecordsAffected >= 0, DONE_COUNT, 0US) Or If(EmRpc, DONE_MORE, 0US), 0, Math.Max(Ler.RecordsAffected, 0))
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            ' Every SQLite failure reaches the client as error 50000, whereas SQL Server reports
            ' each error under its own number.
            Erro(w, 50000, 16, ex.Message)
            Fim(w, If(EmRpc, DONEPROC, DONE), DONE_ERROR, 0, 0)
            Return False
        End Try
        p.Flush()
        w.Write(Parte.ToArray())
        Return True
    End Function

    Private Shared Sub Erro(w As BinaryWriter, Numero As Integer, Classe As Byte, Mensagem As String)
        Token(w, &HAA, Sub(e)
                           e.Write(Numero) : e.Write(CByte(1)) : e.Write(Classe)
                           e.Write(CUShort(Mensagem.Length)) : e.Write(Encoding.Unicode.GetBytes(Mensagem))
                           BVarChar(e, "127.0.0.1") : BVarChar(e, "") : e.Write(1)
                       End Sub)
    End Sub

    Private Shared Sub Fim(w As BinaryWriter, Tipo As Byte, Estado As UShort, Comando As UShort, Linhas As Long)
        w.Write(Tipo) : w.Write(Estado) : w.Write(Comando) : w.Write(Linhas)
    End Sub

    ''' <summary>A token whose body follows its two-byte length.</summary>
    Private Shared Sub Token(w As BinaryWriter, Tipo As Byte, Corpo As Action(Of BinaryWriter))
        Dim Parte As New MemoryStream
        Dim e As New BinaryWriter(Parte, Encoding.Unicode)
        Corpo(e)
        e.Flush()
        w.Write(Tipo) : w.Write(CUShort(Parte.Length)) : w.Write(Parte.ToArray())
    End Sub

    Private Shared Sub BVarChar(w As BinaryWriter, Texto As String)
        w.Write(CByte(Texto.Length)) : w.Write(Encoding.Unicode.GetBytes(Texto))
    End Sub

End Class
