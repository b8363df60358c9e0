''' <summary>
''' Entry point: checks the command-line arguments, builds a SQL Server connection string from them
''' and passes the remaining values to ProcessarEnvio. Work is done only when the first argument
''' equals a fixed token and exactly twelve arguments are given; otherwise a message box is shown
''' and Main ends. ProcessarEnvio deletes the files named by ClsEnvio's FileEnvio and FileResposta,
''' sends, then either opens frmMsg for selected errors or deletes those files again. In both cases
''' it then deletes a per-document text file.
''' </summary>
Module Arranque

    Sub Main()

        Dim CurrVer As String = ""
        Dim Args As New ArrayList
        Dim Chamada_Interna_OK As Boolean = False

        With My.Application.Info.Version
            CurrVer = .Major & "." & .Minor & "." & .Build
        End With

        Try


            For i As Integer = 0 To My.Application.CommandLineArgs.Count - 1
                Args.Add(My.Application.CommandLineArgs.Item(i))

            Next

            If Args.Count < 1 Then
                MsgBox(My.Application.Info.ProductName + " - Chamada inválida.", MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & CurrVer)
            Else
                If Args(0) <> "v25.WSGT.AT" Then
                    MsgBox(My.Application.Info.ProductName + " - Acesso não autorizado.", MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & CurrVer)
                Else
                    If Args.Count() = 12 Then
                        Chamada_Interna_OK = True
                    Else

                        MsgBox(My.Application.Info.ProductName + " - Parametros incompletos.", MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & CurrVer)
                    End If
                End If
            End If

            If Chamada_Interna_OK Then

                Dim sCs As New Data.SqlClient.SqlConnectionStringBuilder
                Dim TipoAmb As Boolean

                sCs("SERVER") = Args(1)
                sCs("DATABASE") = Args(2)
                sCs("UID") = Args(3)

                Try
                    ' The first four characters of the password argument are dropped, so
                    ' "abcdsecret" gives "secret"; a value shorter than four characters throws,
                    ' and the password becomes empty instead.
                    sCs("PWD") = Args(4).ToString.Substring(4)
                Catch ex As Exception
                    sCs("PWD") = ""
                End Try

                sCs("Connect Timeout") = Args(5)

                Dim Apl As String = Args(6)
                ' These implicit conversions throw on non-numeric text, which the outer Catch
                ' reports as a MAIN error before anything is sent.
                Dim TipoOperacao As Integer = Args(7)
                Dim EnvioId As Integer = Args(8)
                Dim sUserWS As String = Args(9)
                Dim sUserWSPwd As String = Args(10)
                Dim sUserApp As String = Args(11)

                TipoAmb = TipoOperacao = 1

                ProcessarEnvio(sCs.ConnectionString, Apl, TipoOperacao, EnvioId, sUserWS, sUserWSPwd, sUserApp, TipoAmb)
            End If

        Catch ex As Exception
            MsgBox("MAIN (Erro):" + ex.Message, MsgBoxStyle.Critical, "Cyraren - Envio de Guias v" & CurrVer)
        End Try
    End Sub

    Sub ProcessarEnvio(sConnectionString As String, sNIFEmp As String, TipoOperacao As Integer, DocID As Integer, sUserWS As String, sUserWSPwd As String, sUserApp As String, bUseTest As Boolean)
        Dim Envio As New ClsEnvio(sConnectionString, sNIFEmp, TipoOperacao, DocID, sUserWS, sUserWSPwd, sUserApp, bUseTest)

        Try
            System.IO.File.Delete(Envio.FileEnvio)
        Catch ex As Exception

        End Try

        Try
            System.IO.File.Delete(Envio.FileResposta)
        Catch ex As Exception

        End Try

        If Not Envio.EnviarDados Then

            ' The dialog opens only for TECSS with error -101 or -102; any other failure ends with
            ' no message from here and without the second deletion below.
            If sUserApp = "TECSS" AndAlso (Envio.ErroNumero = -101 Or Envio.ErroNumero = -102) Then
                Dim frm As New frmMsg(DocID.ToString)
                frm.ShowDialog()
            End If
        Else

            ' For ACSS the files are kept after a successful send; other applications have them
            ' removed.
            If sUserApp <> "ACSS" Then
                Try
                    System.IO.File.Delete(Envio.FileEnvio)
                Catch ex As Exception

                End Try
                Try
                    System.IO.File.Delete(Envio.FileResposta)
                Catch ex As Exception

                End Try
            End If
        End If
        Try
            ' Runs on success and on failure; DocID 57 gives EVWS_57.txt in the program folder.
            System.IO.File.Delete(Application.StartupPath + "\EVWS_" + DocID.ToString + ".txt")
        Catch ex As Exception

        End Try


    End Sub

End Module
