''' <summary>
''' Dialog that shows the plain text of the send and response XML files for one document, with the
''' version appended to its caption. A file that cannot be loaded is replaced by placeholder text in
''' its box, and OK closes the dialog with DialogResult.OK.
''' </summary>
Public Class frmMsg

    Dim m_FileResposta As String
    Dim m_FileEnvio As String


    Sub New(DocID As String)

        Dim CurrVer As String = ""
        InitializeComponent()

        With My.Application.Info.Version

            CurrVer = .Major & "." & .Minor & "." & .Build

        End With


        Me.Text = Me.Text & " v" & CurrVer

        Label1.Text = "Análise de Pedidos/Resposta na Comunicação "

        lblDoc.Text = "Doc ID = " & vbCrLf & DocID

        ' Both files sit in the program folder, so DocID 57 gives R57.xml for the response box and
        ' S57.xml for the send box.
        m_FileResposta = Application.StartupPath + "\R" + DocID.ToString + ".xml"
        m_FileEnvio = Application.StartupPath + "\S" + DocID.ToString + ".xml"

        Try
            eMsg.LoadFile(m_FileEnvio, RichTextBoxStreamType.PlainText)
        Catch ex As Exception
            eMsg.Text = "Documento s/ informação de Envio"
        End Try
        Try
            eResp.LoadFile(m_FileResposta, RichTextBoxStreamType.PlainText)
        Catch ex As Exception
            eResp.Text = "Documento s/ resposta"

        End Try

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
