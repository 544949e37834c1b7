' HTML-encodes text; NewLineToBR then swaps CRLF and lone LF breaks for <br>, so the tags survive
' encoding.
Imports System
Imports System.Web

Public Class HTMLUtil
    Public Shared Function Encode(str As String) As String
        Return HttpUtility.HtmlEncode(str)
    End Function

    Public Shared Function NewLineToBR(str As String) As String
        Return HttpUtility.HtmlEncode(str).Replace(vbNewLine, "<br>").Replace(vbLf, "<br>")
    End Function
End Class
