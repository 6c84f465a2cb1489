Imports Rebex.Mime.Headers

''' <summary>
''' Parses an address list such as "Name1" &lt;email1&gt;, "Name2" &lt;email2&gt; with the Rebex address classes.
''' </summary>
Public Class oclVBAddressParserRebex
    ''' <summary>
    ''' Returns the first address of strIn in strAddr and its display name in strComment (both empty when strIn
    ''' holds no address). On a syntax error returns False with the error text in strComment.
    ''' </summary>
    Public Function M_Parse(ByVal strIn As String, ByRef strAddr As String, ByRef strComment As String) As Boolean
        Try
            Dim oAddrs As MailAddressCollection = strIn
            If oAddrs.Count > 0 Then
                strAddr = oAddrs(0).Address
                strComment = oAddrs(0).DisplayName
            End If
            Return True
        Catch ex As Exception
            strComment = ex.Message
            Return False
        End Try
    End Function
End Class
