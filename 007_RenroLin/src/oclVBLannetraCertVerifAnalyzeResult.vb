Imports System.Text
Imports System.Net.Sockets
Imports Rebex.Net
Imports Rebex.Security.Certificates

''' <summary>
''' SSL cert validation result analyzer
'''
''' Created initially for VBCheckServerCert, which was intended to be separated
''' </summary>
''' <remarks></remarks>
Friend Class oclVBLannetraCertVerifAnalyzeResult
	''' <summary>
	''' Analyzes the result from SSL certificate check and returns the error message.
	''' 
	''' oclVBCheckServerCert.ValidationWithAppProcessing
	''' </summary>
	''' <param name="res">what to analyze</param>
	''' <param name="accResult">default result class (set as "serverError")</param>
	''' <param name="socket">What ssl socket is used - necessary, because of the debug message on error code: CnNotMatch
	''' </param>
	''' <returns>Error message string</returns>
	''' <remarks></remarks>
				Friend Overloads Shared Function Analyze(ByVal res As ValidationResult, ByRef accResult As TlsCertificateAcceptance, ByVal socket As TlsSocket) As String
		Dim status As ValidationStatus
		status = res.Status
		Dim allStatuses As ValidationStatus() = DirectCast(System.Enum.GetValues(GetType(ValidationStatus)), ValidationStatus())
		Dim sb As New StringBuilder()
		For i As Integer = 0 To allStatuses.Length - 1
			' Is the corresponding Status bit set?
			If (status And allStatuses(i)) <> 0 Then
				' Clear the status bit.
				status = status Xor allStatuses(i)
				Dim errmsg As String
				Select Case allStatuses(i)
					Case ValidationStatus.TimeNotValid
						errmsg = "Server certificate has expired or is not valid yet."
						accResult = TlsCertificateAcceptance.Expired
						Exit Select
					Case ValidationStatus.Revoked
						errmsg = "Server certificate has been revoked."
						accResult = TlsCertificateAcceptance.Revoked
						Exit Select
					Case ValidationStatus.UnknownCa
						errmsg = "Server certificate was issued by an unknown authority."
						accResult = TlsCertificateAcceptance.UnknownAuthority
						Exit Select
					Case ValidationStatus.RootNotTrusted
						errmsg = "Server certificate was issued by an untrusted authority."
						accResult = TlsCertificateAcceptance.UnknownAuthority
						Exit Select
					Case ValidationStatus.IncompleteChain
						errmsg = "Server certificate does not chain up to a trusted root authority."
						accResult = TlsCertificateAcceptance.UnknownAuthority
						Exit Select
					Case ValidationStatus.Malformed
						errmsg = "Server certificate is malformed."
						accResult = TlsCertificateAcceptance.Bad
						Exit Select
					Case ValidationStatus.CnNotMatch
						Dim CertCommonName As String = "."
						Try
							Dim cert As Certificate = socket.ServerCertificate.Item(0)
							CertCommonName = String.Format(" (issued to: {0}).", cert.GetCommonName().ToString())
						Catch exc1 As Exception
						End Try
						errmsg = "Server hostname does not match the certificate" & CertCommonName
						accResult = CType(-1, TlsCertificateAcceptance)
						Exit Select
					Case ValidationStatus.UnknownError
						errmsg = String.Format("Error {0:x} encountered while validating server's certificate.", res.NativeErrorCode)
						accResult = TlsCertificateAcceptance.Other
						Exit Select
					Case Else
						errmsg = allStatuses(i).ToString()
						accResult = TlsCertificateAcceptance.Other
						Exit Select
				End Select
				sb.AppendFormat("{0}{1}", errmsg, "|"c)
			End If
		Next i
		Return String.Format("SSL certificate validation threw the following error: {0}", sb.ToString().TrimEnd("|"c))
	End Function
End Class
