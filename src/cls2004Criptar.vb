Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Security code of one line of SAFTv4.txt: DoEncrypta works out the code of a content under a key,
''' and CodigoSeguranca holds it (10 characters).
''' </summary>
Public Class cls2004Criptar

    Dim m_CodigoSeguranca As String = ""

    Public ReadOnly Property CodigoSeguranca As String
        Get
            CodigoSeguranca = m_CodigoSeguranca
        End Get
    End Property

    Public Sub DoEncrypta(Conteudo As String, Code As String)
        Using Hmac As New HMACSHA256(Encoding.UTF8.GetBytes(Code))
            m_CodigoSeguranca = BitConverter.ToString(Hmac.ComputeHash(Encoding.UTF8.GetBytes(Conteudo))).Replace("-", "").Substring(0, 10)
        End Using
    End Sub

End Class
