''' <summary>
''' Maps an SSL option flag set onto a Rebex security mode and SMTP settings. The
''' SSLAllowUnsecuredMode bit is masked off before matching, and SSLNone returns at once with
''' strErrMsg empty and nothing else changed. Without the SSLCheckCertificate bit, a CCertVerifier
''' built over the parms object is installed. Implicit or Explicit sets smtpSecurity; any other
''' value leaves it untouched and fills strErrMsg, yet the suite and version flags still apply.
''' </summary>
Friend Class oclVBTalneFen
	Public Shared Sub SmtpSettingsFromSslOption(ByVal enuSslOption As oclVBSmtpClient.SSLOption, ByVal oSmtpParms As oclVBSmtpParms, ByRef smtpSecurity As Rebex.Net.SslMode, ByRef strErrMsg As String, ByVal oSmtpSettings As Rebex.Net.SmtpSettings, ByVal fSslAllowAllSuites As Boolean, ByVal fSslAllowAllVersions As Boolean)
		strErrMsg = String.Empty
		Select Case enuSslOption And Not oclVBSmtpClient.SSLOption.SSLAllowUnsecuredMode
			Case oclVBSmtpClient.SSLOption.SSLNone
				Return
		End Select
		If (enuSslOption And oclVBSmtpClient.SSLOption.SSLCheckCertificate) <> oclVBSmtpClient.SSLOption.SSLCheckCertificate Then

			oSmtpSettings.SslServerCertificateVerifier = New oclVBSmtpClient.CCertVerifier(oSmtpParms)
		End If
		Select Case enuSslOption And Not oclVBSmtpClient.SSLOption.SSLAllowUnsecuredMode
			Case oclVBSmtpClient.SSLOption.SSLImplicit
				smtpSecurity = Rebex.Net.SslMode.Implicit
			Case oclVBSmtpClient.SSLOption.SSLExplicit
				smtpSecurity = Rebex.Net.SslMode.Explicit
			Case Else
				strErrMsg = String.Format("SSL option ({0} not supported)", enuSslOption)
		End Select
		If fSslAllowAllSuites = True Then
			oSmtpSettings.SslAllowedSuites = Rebex.Net.TlsCipherSuite.All
		End If
		If fSslAllowAllVersions = True Then
			oSmtpSettings.SslAllowedVersions = Rebex.Net.TlsVersion.Any
		End If
	End Sub
End Class
