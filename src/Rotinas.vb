Namespace Cyraren

    ''' <summary>
    ''' Shared routines.
    ''' </summary>
    Public Module Rotinas

        ''' <summary>
        ''' Makes a text safe to stand inside an XML element: &amp;, &lt;, &gt; and quotes are escaped.
        ''' </summary>
        Public Function CVStringXML(sTexto As String) As String
            Return System.Security.SecurityElement.Escape(sTexto)
        End Function

    End Module

End Namespace
