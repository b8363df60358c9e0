' Loads company and installation settings from SAFTv4.txt in the folder given to the constructor
' and exposes them as read-only properties. Each line carries a two-character code and a
' ten-character security code. The security code must equal the CodigoSeguranca that
' cls2004Criptar reports after DoEncrypta runs on the line's content with the constructor's key,
' unless Sempre is set before ReadFile. Codes missing from the file leave the constructor's
' defaults in place. ReadFile returns False and fills Mensagem when the file cannot be opened or a
' line fails the check.
Imports System.IO
Imports System.IO.File
Public Class ClsRead

    Dim m_Empresa As String
    Dim m_Morada As String
    Dim m_Cidade As String
    Dim m_CPostal As String
    Dim m_NIF As String
    Dim m_Pais As String

    ''' <summary>
    ''' m_Path is the folder searched for SAFTv4.txt, and m_Code is the key passed to DoEncrypta for
    ''' every line.
    ''' </summary>
    Dim m_Path As String
    Dim m_CSCity As String
    Dim m_CSNumero As String
    Dim m_AnoCTB As Integer
    Dim m_TipoSistema As Integer
    Dim m_Estabelecimento As String
    Dim m_Mensagem As String
    Dim m_Code As String
    Dim m_Sempre As Boolean


    Sub New(Path As String, CodFile As String)
        ' These defaults remain for any code the file lacks: country PT, establishment Sede,
        ' system type 0, and the current year.
        m_Pais = "PT"
        m_Cidade = ""
        m_Morada = ""
        m_CPostal = ""
        m_NIF = ""
        m_Empresa = ""
        m_Path = Path
        m_Code = CodFile
        m_CSNumero = ""
        m_CSCity = ""
        m_Estabelecimento = "Sede"
        m_TipoSistema = 0
        m_AnoCTB = Now.Year
        m_Sempre = False
    End Sub

    Public Property Sempre As Boolean
        Get
            Sempre = m_Sempre
        End Get
        Set(value As Boolean)
            m_Sempre = value
        End Set
    End Property

    Public ReadOnly Property Mensagem As String
        Get
            Mensagem = m_Mensagem
        End Get
    End Property

    Public ReadOnly Property Empresa As String
        Get
            Empresa = m_Empresa
        End Get
    End Property

    Public ReadOnly Property Morada As String
        Get
            Morada = m_Morada
        End Get
    End Property

    Public ReadOnly Property CPostal As String
        Get
            ' Twenty spaces are appended on every read, so "1000-001" comes back 28 characters
            ' long.
            CPostal = m_CPostal + Space(20)
        End Get
    End Property

    Public ReadOnly Property NIF As String
        Get
            NIF = m_NIF
        End Get
    End Property

    Public ReadOnly Property Cidade As String
        Get
            Cidade = m_Cidade
        End Get
    End Property

    Public ReadOnly Property Pais As String
        Get
            Pais = m_Pais
        End Get
    End Property

    Public ReadOnly Property CSCity As String
        Get
            CSCity = m_CSCity
        End Get
    End Property

    Public ReadOnly Property CSNumero As String
        Get
            CSNumero = m_CSNumero
        End Get
    End Property

    Public ReadOnly Property AnoCTB As Integer
        Get
            AnoCTB = m_AnoCTB
        End Get
    End Property

    Public ReadOnly Property Estabelecimento As String
        Get
            Estabelecimento = m_Estabelecimento
        End Get
    End Property

    Public ReadOnly Property TipoSistema As Integer
        Get
            TipoSistema = m_TipoSistema
        End Get
    End Property

    Public Function ReadFile() As Boolean
        Dim ftext As String = ""

        Dim Filtr As FileStream = Nothing
        Dim Rd As StreamReader
        Dim bExec As Boolean

        bExec = True

        Try

            ' A missing file raises FileNotFoundException, which is an IOException, so the handler
            ' below catches it and ReadFile returns False.
            Filtr = New FileStream(m_Path & "\SAFTv4.txt", FileMode.Open, FileAccess.Read, FileShare.Read)
            Rd = New StreamReader(Filtr, System.Text.Encoding.Default)

            Rd.BaseStream.Seek(0, SeekOrigin.Begin)

            Dim Linha As String = ""
            Dim Conteudo As String = ""

            Dim cFile As New cls2004Criptar

            While Rd.Peek() > -1
                ftext = Rd.ReadLine()
                ' Layout: a two-character code, '=' at index 2, a 10-character security code at
                ' 3–12, then the content from index 14. Index 13 is skipped. Lines without '=' at
                ' index 2, blank or short ones among them, are ignored.
                If Mid(ftext, 3, 1) = "=" Then

                    Linha = ftext.Substring(0, 2)

                    Dim sCodSeg As String = Mid(ftext, 4, 10)
                    Conteudo = Mid(ftext, 15)

                    ' The check below compares the line's ten-character code with the
                    ' CodigoSeguranca left by this call.
                    cFile.DoEncrypta(Conteudo, m_Code)

                    If sCodSeg = cFile.CodigoSeguranca Or m_Sempre Then

                        ' Unknown codes pass the check but are ignored; a repeated code overwrites
                        ' the earlier value, so the last line wins.
                        Select Case Linha
                            Case "01"  'Empresa
                                m_Empresa = Conteudo.Trim
                            Case "02"  'Morada
                                m_Morada = Conteudo.Trim
                            Case "03"  'Cidade
                                m_Cidade = Conteudo.Trim
                            Case "04"  'cpostal
                                m_CPostal = Conteudo.Trim
                            Case "05"  'nif
                                m_NIF = Conteudo.Trim

                            Case "06"  'citySede
                                m_CSCity = Conteudo.Trim
                            Case "07"  'numero apurado
                                m_CSNumero = Conteudo.Trim
                            Case "08"  'Tipo Sistema
                                ' The first character is the system type and the rest is the
                                ' establishment, so "2Loja" gives 2 and "Loja". Empty content keeps both.
                                If Conteudo.Trim.Length > 0 Then
                                    Conteudo += "                         "
                                    m_Estabelecimento = Conteudo.Trim.Substring(1)
                                    ' Converting the first character to Integer throws for a
                                    ' non-digit such as "XLoja". The IOException handler does not
                                    ' catch that, so it leaves ReadFile after Finally closes the
                                    ' stream, with Estabelecimento already changed.
                                    m_TipoSistema = Conteudo.Trim.Substring(0, 1)
                                End If
                            Case "99"  'AnoSemCTB
                                ' The content must be whole-number text; otherwise the conversion
                                ' throws past the IOException handler.
                                m_AnoCTB = Conteudo.Trim
                        End Select
                    Else
                        ' Reading stops at the first failing line: earlier lines keep their values
                        ' and later lines are not read.
                        m_Mensagem = "Valores da Empresa Inválidos."
                        bExec = False
                        Exit While
                    End If
                End If

            End While

        Catch ex As IOException

            m_Mensagem = "ERRO AO ABRIR SAFTv4.txt >" & ex.Message
            bExec = False

        Finally
            If Filtr IsNot Nothing Then Filtr.Close()
        End Try

        ' True only when the whole file was read with every keyed line passing the check, or with
        ' Sempre set.
        ReadFile = bExec
    End Function

End Class
