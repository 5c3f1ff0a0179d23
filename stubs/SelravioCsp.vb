' Stand-in for the CSP component "aloahacsp.selravio_csp", which is not to be had. It offers only
' what SelravioCrypto.makeTSA calls: info, forcetimestamp and POSTURL, which posts the text to the
' address over HTTP and returns the reply.
Imports System.Net
Imports System.Runtime.InteropServices

Namespace aloahacsp

<ProgId("aloahacsp.selravio_csp")>
Public Class selravio_csp

    ''' <summary>
    ''' Above zero: the component is present.
    ''' </summary>
    Public Function info() As Integer
        Return 1
    End Function

    Public Property forcetimestamp As Boolean

    ''' <summary>
    ''' Posts Data to URL, with ContentType when one is given, and returns the reply's text, one
    ''' character a byte, as makeTSA turns it back into bytes.
    ''' </summary>
    Public Function POSTURL(ByVal URL As String, ByVal Data As String, ByVal ContentType As String) As String
        Using Client As New WebClient()
            Client.Encoding = Text.Encoding.GetEncoding(1252)
            If ContentType <> "" Then Client.Headers(HttpRequestHeader.ContentType) = ContentType
            Return Client.UploadString(URL, "POST", Data)
        End Using
    End Function

End Class

End Namespace
