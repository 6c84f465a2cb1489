Imports Rebex.Net
''' <summary>
''' Public fields with defaults, written directly by callers; only the authentication setup and the
''' sender lookup hold logic here.
''' </summary>
Friend Class oclVBSmtpParms
	Public PSender As String
	''' <summary>
	''' Defaults to True, so PSenderOrNull returns the sender unless a caller clears this flag.
	''' </summary>
	Public PUseMailFrom As Boolean = True
	Public PRcptTo As String
    Public PSendReceivedMsg As Boolean
    Public PResult As Boolean = True
    Public PServerResponse As String = String.Empty
    Public PCurrentMsgIndex As Integer = -1
    Public PTotalSent As Integer = 0
    Public PWelcome As String
    Public PLogonMsg As String

    Public PenumSmtpAuth As Rebex.Net.SmtpAuthentication
    Public PstrLogin As String = String.Empty
    Public PstrPwd As String = String.Empty
	Public PstrSslCertCheckResult As String = String.Empty

	Public Sub New(ByVal strSender As String, ByVal strRcptTo As String, ByVal fSendReceivedMsg As Boolean)
		PRcptTo = strRcptTo
		PSender = strSender
		PSendReceivedMsg = fSendReceivedMsg
	End Sub
	Public Sub New()
		PRcptTo = String.Empty
		PSender = String.Empty
		PSendReceivedMsg = False
	End Sub

	''' <summary>
	''' None clears both credentials, stores Auto and returns True; any other mode stores login and
	''' password as given and returns False only when the login is null or empty.
	''' </summary>
	Public Function M_SetAuthParms(ByVal enumSmtpAuth As oclVBSmtpClient.LannetraSmtpAuthentication, ByVal strLogin As String, ByVal strPwd As String) As Boolean
		If enumSmtpAuth = oclVBSmtpClient.LannetraSmtpAuthentication.None Then
			PstrLogin = String.Empty
			PstrPwd = String.Empty
			PenumSmtpAuth = Rebex.Net.SmtpAuthentication.Auto
			Return True
		Else
			PstrLogin = strLogin
			PstrPwd = strPwd
			PenumSmtpAuth = enumSmtpAuth
			Return Not String.IsNullOrEmpty(strLogin)
		End If
	End Function
	''' <summary>
	''' Looks only at the login, so after M_SetAuthParms with None it is False even though the mode
	''' holds Auto.
	''' </summary>
	Public ReadOnly Property P_fDoLogin() As Boolean
		Get
			Return Not String.IsNullOrEmpty(PstrLogin)
		End Get
	End Property
	''' <summary>
	''' With PUseMailFrom False this gives the SMTP null reverse-path "&lt;&gt;" instead of PSender.
	''' </summary>
	Public ReadOnly Property PSenderOrNull() As String
		Get
			If PUseMailFrom Then
				Return PSender
			Else
				Return "<>"
			End If
		End Get
	End Property
End Class
