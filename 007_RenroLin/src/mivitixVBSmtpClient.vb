Imports Rebex
Imports Rebex.Net
Imports Rebex.Mail
Imports Rebex.Mime
Imports Rebex.Mime.Headers
Imports System.Runtime.InteropServices
Imports RenroLin.oclVBTalneFen

''' -----------------------------------------------------------------------------------
''' Summary : Smtpclient object. For spam filter.
'''           Send order is:
'''           - send envelope from command. Use "from" parameter with "return" and "ENVID" options.
'''             MAIL FROM:&lt;sender@example.com&gt; RET=HDRS ENVID=envid123456
'''           - send mail message
''' ------------------------------------------------------------------------------------
<ComClass(oclVBSmtpClient.ClassId, oclVBSmtpClient.InterfaceId, oclVBSmtpClient.EventsId)> _
Public Class oclVBSmtpClient
    ''' <summary>
    ''' These three GUIDs are handed to the ComClass attribute on the class and fix the COM identity
    ''' of the class, its default interface and its event interface. COM clients bind to these
    ''' values, so changing any of them makes existing clients stop finding this class or its
    ''' events.
    ''' </summary>
    Public Const ClassId As String = "0134b256-cba7-4493-b451-f32f8f695115"
    Public Const InterfaceId As String = "734e1e3c-de09-4157-b510-9603299e1af8"
    Public Const EventsId As String = "40b070dc-475a-4270-b5a2-7ae21087692f"

#Region "event"

    'Events
    Public Event EConnectDone(ByVal fConnected As Boolean, ByVal strLoginMethod As String, ByVal strMsg As String)
    ''' <summary>
    ''' Raised once per send attempt. In normal mode it comes from RebexSendMsgDone. In send direct
    ''' mode it is forwarded from the background sender's ESendDirDone, so handlers receive the
    ''' outcome the same way in both modes.
    ''' </summary>
    Public Event ESendMsgDone(ByVal fOK As Boolean, ByVal strErrMsg As String)
    ''' <summary>
    ''' Raised by MessageHeaderTasks with every argument ByRef. A handler may rewrite the envelope
    ''' sender or the first From address, but the new value is applied only if it also sets the
    ''' matching Modified flag. Returning a non-empty strReplaceInHdrs makes the code replace that
    ''' text, case-insensitively, with strNewValInHdrs in the Return-Path, Return-Receipt-To and
    ''' Disposition-Notification-To headers.
    ''' </summary>
    Public Event ERewriteMailHeaders(ByRef strEnvelopeFrom As String, ByRef fEnvelopeFromModified As Boolean, ByRef strFromHeaderAddr As String, ByRef strFromHeaderDisplayName As String, ByRef fFromHeaderModified As Boolean, ByRef strReplaceInHdrs As String, ByRef strNewValInHdrs As String)

    ''' <summary>
    ''' Both events echo the raw protocol lines of the connected client only. They are fed by the
    ''' moSmtpCli CommandSent and ResponseRead handlers; the send direct client has its own handlers
    ''' and does not raise them.
    ''' </summary>
    Public Event EDataReceived(ByVal strData As String)
    Public Event EDataSent(ByVal strData As String)

    ''' <summary>
    ''' Raised from AsyncDisconnectDone. The string is the server's reply to QUIT on success, or a
    ''' formatted error message on failure.
    ''' </summary>
    Public Event EDisconnectDone(ByVal fOK As Boolean, ByVal strServerResponse As String)
    ''' <summary>
    ''' Raised once per recipient domain in send direct mode, after that domain's MX servers have
    ''' been tried. It is relayed through CSendToDomains' ProgressChanged, so the DomainDone report
    ''' is marshalled by the BackgroundWorker before it arrives here.
    ''' </summary>
    Public Event ESendDirectDomainDone(ByVal strDomain As String, ByVal strSmtpServer4Domain As String, ByVal fSuccess As Boolean)
    ''' <summary>
    ''' Only fires when M_Connect ran with TraceOption.ToEvent, because only then is
    ''' moLogWriterEvent created and wired to the client.
    ''' </summary>
    Public Event ETrace(ByVal strData As String)
    ''' <summary>
    ''' The byte count is clamped to Integer.MaxValue by every sender, because the library reports a
    ''' wider type than this COM-visible signature carries.
    ''' </summary>
    Public Event EProgress(ByVal lngBytesSent As Integer)
    ''' <summary>
    ''' The two flags are passed through untouched for the host to interpret. Internal calls use
    ''' (True, True) for failures in header processing and (False, False) for informational
    ''' replacement notes.
    ''' </summary>
    Public Event EDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean, ByVal fSetErrFlag As Boolean)

#End Region

#Region "variables"

    ''' <summary>
    ''' Set True by M_SendDirect and False by M_Connect. It decides whether PESMTP_DSN reads the
    ''' send direct result and whether M_CloseImmediate stops the background sender or disposes the
    ''' connected client.
    ''' </summary>
    Private mfInSendDirectMode As Boolean = False
    ''' <summary>
    ''' Stored by M_Connect and reused for BeginConnect. P_strServer exposes the same value.
    ''' </summary>
    Private mstrServer As String
    Private mintPort As Integer

    'smtp network objects. Wrapped in function Create_object only 
    Private WithEvents moSmtpCli As Rebex.Net.Smtp
    ''' <summary>
    ''' Per-send state holder. M_Connect and M_SendDirect each replace it with a new instance.
    ''' M_Send has no reset of its own and reuses the instance built by the preceding M_Connect,
    ''' which already carries the timeout, HELO domain and trace settings.
    ''' </summary>
    Private moMsgSendParms As CMsgSendParms

    'To get an event with server responses during "send direct"
    Private WithEvents moLogWriterEvent As oclVBLannetraLogwriterEvent

    ''' <summary>
    ''' Last reply line seen from the connected server. ResponseRead keeps a 4xx/5xx reply from
    ''' being overwritten by a later 250, so error paths can still report the rejection.
    ''' </summary>
    Private mstrServerResponse As String = String.Empty

    'flag if closehard has been executed
    Private mfSmtpDisconnectInProgress As Boolean = False

    'trace file
    Private mstrTraceFile As String = String.Empty
    ''' <summary>
    ''' Copied into CMsgSendParms when M_Connect or M_SendDirect starts. Changing it afterwards only
    ''' affects the next connect or send direct.
    ''' </summary>
    Private menumTraceoption As TraceOption = TraceOption.None

    ''' <summary>
    ''' Copied into the per-send parameters by M_Send and M_SendDirect. When it is False,
    ''' M_InitSmtpCli4Msg clears the Chunking extension bit for that message.
    ''' </summary>
    Private mfEnableChunking As Boolean = True

    'Set to true in abort function
    Private mfAbortInProgress As Boolean = False

    ''' <summary>
    ''' While True, ResponseRead appends every 250 reply to mstrEsmtpResponse. It is set just before
    ''' BeginConnect and cleared at the start of AsyncConnectDone, so it mainly captures the EHLO
    ''' capability lines.
    ''' </summary>
    Private mfConnectInProgress As Boolean = False
    ''' <summary>
    ''' While True, each command sent is passed to GetAuthenticationMethod. It is raised just before
    ''' BeginLogin and lowered in AsyncLogindone, so only the AUTH exchange is inspected.
    ''' </summary>
    Private mfAuthenticationInProgress As Boolean = False
    ''' <summary>
    ''' Holds a library enum value. The initial -1 equals LannetraSmtpAuthentication.None, which
    ''' LoginMethodUsed turns into an empty string.
    ''' </summary>
    Private mSmtpAuthMethodUsed As Rebex.Net.SmtpAuthentication = -1
    ''' <summary>
    ''' Accumulated EHLO 250 lines, each followed by CRLF. M_Connect clears it, and
    ''' P_strEsmtpResponse exposes it.
    ''' </summary>
    Private mstrEsmtpResponse As String = String.Empty

    'Send direct
    Private WithEvents moSendToDomains As CSendToDomains
    ''' <summary>
    ''' Overwritten by each ESendDirDomainDone, so after a send direct it reflects the DSN support
    ''' of the last domain reported.
    ''' </summary>
    Private mfSendDirectsupportsDSN As Boolean = False

#End Region

#Region "Properties"

    ''' <summary>
    ''' In send direct mode there is no single connected server, so the value comes from the last
    ''' domain processed. Otherwise it reads the DSN extension bit advertised by the connected
    ''' client, and a missing client gives False.
    ''' </summary>
    Public ReadOnly Property PESMTP_DSN() As Boolean
        Get
            If mfInSendDirectMode Then
                Return mfSendDirectsupportsDSN
            Else
                Return SmtpServerSupportsDSN(moSmtpCli)
            End If
        End Get
    End Property

    Public ReadOnly Property P_strServerResponse() As String
        Get
            Return mstrServerResponse
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the server did not advertise the SIZE extension. Callers must read 0 as "no
    ''' limit announced", not as a zero-byte limit.
    ''' </summary>
    Public ReadOnly Property PintMaxMessageSize() As Integer
        Get
            If (moSmtpCli.SupportedExtensions And Rebex.Net.SmtpExtensions.Size) = Rebex.Net.SmtpExtensions.Size Then
                Return moSmtpCli.MaxMailSize
            Else
                Return 0
            End If

        End Get
    End Property

    Public ReadOnly Property P_strEsmtpResponse() As String
        Get
            Return mstrEsmtpResponse
        End Get
    End Property

    ''' <summary>
    ''' The stored library enum is returned as LannetraSmtpAuthentication by plain numeric
    ''' conversion. This keeps the custom markers -1 (None) and -2 (Unknown) intact.
    ''' </summary>
    Public ReadOnly Property P_AuthMethodUsed() As LannetraSmtpAuthentication
        Get
            Return mSmtpAuthMethodUsed
        End Get
    End Property

    ''' <summary>
    ''' A non-empty tag is the switch that enables make-unique processing in MessageHeaderTasks.
    ''' </summary>
    Private ReadOnly Property PfCheckMakeUniqueTag() As Boolean
        Get
            Return Not String.IsNullOrEmpty(mstrMakeUniqueTag)
        End Get
    End Property

    Private mstrMakeUniqueTag As String = String.Empty
    ''' <summary>
    ''' for incoming smtp
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Property PstrMakeUniqueTag() As String
        Get
            Return mstrMakeUniqueTag
        End Get
        Set(ByVal value As String)
            mstrMakeUniqueTag = value
        End Set
    End Property

    ''' <summary>
    ''' Passed as fInSenderDomainOnly to CheckAndRemoveMakeUniqueTag for the Sender, Reply-To, To
    ''' and Cc addresses. When True, an address is only rewritten if its domain matches the From
    ''' header address's domain.
    ''' </summary>
    Private mfMakeUniqueTagCheckInSenderDomainOnly As Boolean = True
    ''' <summary>
    ''' In from and reply-to header, is make unique tag replaced for all domains, or in address 
    ''' only emails from same domain are replaced.
    ''' The replacement in envelope from, to / cc header is always done only if address has sender domain.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Property PfMakeUniqueTagCheckInSenderDomainOnly() As Boolean
        Get
            Return mfMakeUniqueTagCheckInSenderDomainOnly
        End Get
        Set(ByVal value As Boolean)
            mfMakeUniqueTagCheckInSenderDomainOnly = value
        End Set
    End Property

    Private mfRewriteFromDisplayname As Boolean = False
    ''' <summary>
    ''' If "Mu_et_rfd=1" parameter in the request body (set in incoming sendmail management interface)
    ''' </summary>
    Public Property PfRewriteFromDisplayname() As Boolean
        Get
            Return mfRewriteFromDisplayname
        End Get
        Set(ByVal value As Boolean)
            mfRewriteFromDisplayname = value
        End Set
    End Property

    ''' <summary>
    ''' Reads results from the current CMsgSendParms. In send direct mode the same CEnvelopeRcptTo
    ''' objects are also held by the domain groups, so results recorded per domain show up here.
    ''' </summary>
    Public ReadOnly Property PHasInvalidRecips() As Boolean
        Get
            Return moMsgSendParms.PHasInvalidRecipients
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any recipient has PfOK set. Recipients start with PfOK True, so during a
    ''' normal send every recipient not rejected by the server counts as valid.
    ''' </summary>
    Public ReadOnly Property PHasValidRecips() As Boolean
        Get
            Return moMsgSendParms.PHasValidRecipients
        End Get
    End Property

    ''' <summary>
    ''' One entry per envelope recipient, in the order they were passed. An accepted recipient gives
    ''' an empty string, and a failed one gives its recorded reply or a placeholder text.
    ''' </summary>
    Public ReadOnly Property ParrRctpToResults() As String()
        Get
            Return moMsgSendParms.ParrRcptToResults
        End Get
    End Property

    Public ReadOnly Property PstrValidRecipients() As String
        Get
            Return moMsgSendParms.PstrValidRecips
        End Get
    End Property

    Public Property PfEnableChunking() As Boolean
        Get
            Return mfEnableChunking
        End Get
        Set(ByVal Value As Boolean)
            mfEnableChunking = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to SmtpSettingsFromSslOption only by M_Connect. Send direct always passes False for
    ''' both allow-all flags.
    ''' </summary>
    Private mfSslAllowAllSuites As Boolean = False
    Public Property PSslAllowAllSuites() As Boolean
        Get
            Return mfSslAllowAllSuites
        End Get
        Set(ByVal Value As Boolean)
            mfSslAllowAllSuites = Value
        End Set
    End Property

    ''' <summary>
    ''' Same route as PSslAllowAllSuites: it only influences connections opened by M_Connect.
    ''' </summary>
    Private mfSslAllowAllVersions As Boolean = False
    Public Property PSslAllowAllVersions() As Boolean
        Get
            Return mfSslAllowAllVersions
        End Get
        Set(ByVal Value As Boolean)
            mfSslAllowAllVersions = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by AsyncConnectDone from the TLS cipher, or with an error text. M_Connect clears it,
    ''' so after a plain connection it stays empty.
    ''' </summary>
    Public ReadOnly Property PSmtpSSLConnectionInfo() As String
        Get
            Return mstrSmtpSSLConnectionInfo
        End Get
    End Property

    Public Property PTraceOption() As TraceOption
        Get
            Return menumTraceoption
        End Get
        Set(ByVal Value As TraceOption)
            menumTraceoption = Value
        End Set
    End Property

    Public Property PTraceFile() As String
        Get
            Return mstrTraceFile
        End Get
        Set(ByVal Value As String)
            mstrTraceFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Once M_SendDirect has created moSendToDomains it is never cleared, so from then on this
    ''' reports the send direct client's trace writer error, even after a later M_Connect. Otherwise
    ''' it reads the connected client's clear-text writer, and any other writer type gives an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property PTraceFileWriteErr() As String
        Get
            If moSendToDomains IsNot Nothing Then
                Return moSendToDomains.PTraceFileWriteErr
            End If
            If moSmtpCli IsNot Nothing AndAlso TypeOf moSmtpCli.LogWriter Is oclVBLannetraLogwriterClear Then
                ' Only the clear-text writer exposes an error message. The hex file writer and the
                ' event writer give nothing here.
                Return CType(moSmtpCli.LogWriter, oclVBLannetraLogwriterClear).P_strErrMsg
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property P_strServer() As String
        Get
            Return mstrServer
        End Get
    End Property

    ''' <summary>
    ''' Folds the library's numeric states onto three values of enumSmtpState. A state not listed
    ''' falls out of the Select, and the property then returns the enum's default of 0,
    ''' ESMTP_Disconnected.
    ''' </summary>
    Public ReadOnly Property P_SmtpState() As enumSmtpState
        Get
            Select Case moSmtpCli.State
                ' The same numeric state 6 is what M_Connect and RebexSendMsgDone test for, so
                ' those places and this mapping stay consistent when read together.
                Case Rebex.Net.SmtpState.Disconnected, CType(6, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_Disconnected
                Case CType(1, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_Disconnected
                Case CType(3, Rebex.Net.SmtpState), CType(7, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_DataTransfert
                Case CType(5, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_Connected
                Case CType(4, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_Connected
                Case CType(2, Rebex.Net.SmtpState)
                    Return enumSmtpState.ESMTP_Connected
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Uses the exception from CheckConnectionState as the signal: any exception yields False, and
    ''' normal return yields True.
    ''' </summary>
    Public ReadOnly Property P_IsConnected() As Boolean
        Get
            Try
                moSmtpCli.CheckConnectionState()
                Return True
            Catch Ex As Exception
                Return False
            End Try
        End Get
    End Property

#End Region

#Region "smtp resolve domain"

    ''' <summary>
    ''' dns resolution for a domain 
    ''' based on demo framework from Rebex
    ''' </summary>
    ''' <param name="strDomain"></param>
    ''' <param name="arrSmtpServers"></param>
    ''' <param name="fDiagnosticErrMsg">If true, priority of strErrMsg is reason why domain is not resolved.
    ''' If false, this information is skipped. Info in strErrMsg is used for recent code, when technical error message
    ''' was added in case no smtp server could be resolved.</param>
    ''' <param name="strErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ResolveDomain(ByVal strDomain As String, ByRef arrSmtpServers As String(), ByVal fDiagnosticErrMsg As Boolean, ByRef strErrMsg As String) As Boolean
        ' Starts empty so that a successful MX lookup returns no message. Only the A-record
        ' fallback and the error paths fill it.
        strErrMsg = String.Empty
        Try
            ' Queries the DNS servers configured on the machine rather than a fixed server, with a
            ' 10 second timeout per resolver call.
            Dim dnsServers As String() = DnsClient.GetDnsList()
            Dim resolver As MXResolver = New MXResolver(dnsServers)
            resolver.Timeout = 10000 '10 sec
            ' asking system for the MX records of the given domain
            arrSmtpServers = resolver.Resolve(strDomain)
            ' No MX records: fall back to the domain's own address records. If any exist, the
            ' result becomes the single entry strDomain, so the caller connects to the domain name
            ' itself. The message "Use A records" is set even though the function then returns
            ' True.
            If arrSmtpServers.Length = 0 Then
                Try
                    Dim hostInfo As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strDomain)
                    If Not TypeOf hostInfo Is System.Net.IPHostEntry Then
                        strErrMsg = "hostInfo is not defined. Has not been checked yet."
                    ElseIf hostInfo.AddressList Is Nothing Then
                        strErrMsg = "hostInfo exists - no A records"
                    ElseIf hostInfo.AddressList.Length = 0 Then
                        strErrMsg = "hostInfo exists - 0 A record"
                    Else
                        strErrMsg = "Use A records"
                        ReDim arrSmtpServers(0)
                        arrSmtpServers(0) = strDomain
                    End If
                Catch exSock As System.Net.Sockets.SocketException
                    ' A HostNotFound socket error gets a fixed DNS text. Any other socket error
                    ' keeps the framework message behind a "[sockEx]" prefix.
                    Select Case exSock.SocketErrorCode
                        Case System.Net.Sockets.SocketError.HostNotFound
                            strErrMsg = "78 [DNS] No DNS record available for host name"
                        Case Else
                            strErrMsg = "[sockEx] " & exSock.Message
                    End Select
                Catch ex As Exception
                    strErrMsg = "[Ex (dns)] " & ex.Message
                End Try
            End If
            ' Success means at least one server name, whether from MX records or the A-record
            ' fallback.
            Return arrSmtpServers.Length > 0
        Catch dnsex As Rebex.Net.DnsException
            ' The library's DNS failures carry a status value, which is appended so that different
            ' resolver failures can be told apart.
            strErrMsg = "[DnsEx] " & dnsex.Message & " (dnsEx.status = " & dnsex.Status.ToString & ")"
            Return False
        Catch Ex As Exception
            strErrMsg = "[Ex] " & Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' COM-facing wrapper. An empty domain returns False with an empty message and leaves
    ''' arrSmtpServers as the caller passed it. Otherwise the lookup and its message come from
    ''' ResolveDomain.
    ''' </summary>
    Public Function M_ResolveDomain(ByVal strDomain As String, <MarshalAs(UnmanagedType.SafeArray)> ByRef arrSmtpServers As String(), ByRef strErrMsg As String) As Boolean
        If String.IsNullOrEmpty(strDomain) Then
            strErrMsg = String.Empty
            Return False
        Else
            Return ResolveDomain(strDomain, arrSmtpServers, True, strErrMsg)
        End If
    End Function
#End Region

#Region "string utilities"

    ''' <summary>
    ''' Splits pstrLine at the first occurrence of pstrSearch: it returns the text before the match
    ''' and leaves the text after it in pstrLine. Example: with line "a&gt;b c" and search "&gt;",
    ''' it returns "a" and the line becomes "b c". With no match, the whole line is returned and
    ''' pstrLine becomes empty. Positions are 1-based because InStr, Left and Mid are used.
    ''' </summary>
    Private Shared Function Token(ByRef pstrLine As String, ByVal pstrSearch As String, ByVal intComparemethod As CompareMethod) As String
        Dim strToken As String
        Dim lngSearchLen As Integer = Len(pstrSearch)
        Dim lngPos As Integer = InStr(1, pstrLine, pstrSearch, intComparemethod)
        If lngPos > 0 Then
            strToken = Left(pstrLine, lngPos - 1)
            pstrLine = Mid(pstrLine, lngPos + lngSearchLen)
        Else
            strToken = pstrLine
            pstrLine = String.Empty
        End If
        Return strToken
    End Function

    Private Shared Function Token(ByRef pstrLine As String, ByVal pstrSearch As String) As String
        Return Token(pstrLine, pstrSearch, CompareMethod.Binary)
    End Function

    ''' <summary>
    ''' Flattens multi-line server text into one line by turning each CRLF into a space. Null or
    ''' empty input is returned unchanged.
    ''' </summary>
    Private Shared Function ReplCrLf(ByVal strIn As String) As String
        If String.IsNullOrEmpty(strIn) Then
            Return strIn
        Else
            Return strIn.Replace(vbCrLf, " ")
        End If
    End Function

    ''' <summary>
    ''' For multi-line SMTP replies such as "550-first\r\n550 last", the separator CRLF plus "550 "
    ''' is removed, giving "550-firstlast". Replies shorter than five characters, or those not
    ''' starting with 4 or 5 followed by a dash at index 3, only have their CRLFs replaced by
    ''' spaces.
    ''' </summary>
    Private Shared Function CleanMultilineErrMsg(ByVal strErrMsg As String) As String
        If String.IsNullOrEmpty(strErrMsg) OrElse strErrMsg.Length <= 4 Then
            Return ReplCrLf(strErrMsg)
        ElseIf (strErrMsg.Chars(0) = "4"c Or strErrMsg.Chars(0) = "5"c) And strErrMsg.Chars(3) = "-"c Then
            Dim strLineSeparator As String = vbCrLf & strErrMsg.Substring(0, 3) & " "
            Return strErrMsg.Replace(strLineSeparator, String.Empty)
        Else
            Return ReplCrLf(strErrMsg)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Builds a one-line error text tagged with the calling step and "Rbx" for library SMTP
    ''' exceptions or "Gen" for anything else. Only a timeout includes the last server response.
    ''' fTimeout is reported back, but only RebexSendMsgDone passes a variable; other callers pass a
    ''' literal, so the flag is dropped for them.
    ''' </summary>
    Friend Shared Function SmtpExceptionErrMsg(ByVal ex As Exception, ByVal strFunction As String, ByVal strServerResponse As String, ByRef fTimeout As Boolean) As String
        fTimeout = False
        If TypeOf ex Is SmtpException Then
            Dim srbexExc As SmtpException = DirectCast(ex, SmtpException)
            Select Case srbexExc.Status
                Case SmtpExceptionStatus.Timeout
                    fTimeout = True
                    Return String.Format("{0} / {1} ({2}, Rbx)", ex.Message, strServerResponse, strFunction)
                Case SmtpExceptionStatus.AsyncError
                    If srbexExc.InnerException Is Nothing Then
                        Return String.Format("{0} ({1}, Rbx)", ReplCrLf(ex.Message), strFunction)
                    Else
                        ' For asynchronous failures the inner exception holds the real cause, so
                        ' its message replaces the outer generic one.
                        Return String.Format("AsyncError: {0} ({1}, Rbx)", ReplCrLf(ex.InnerException.Message), strFunction)
                    End If
                Case Else
                    Return String.Format("{0} ({1}, Rbx)", ReplCrLf(ex.Message), strFunction)
            End Select
        Else
            Return String.Format("{0} ({1}, Gen)", ReplCrLf(ex.Message), strFunction)
        End If
    End Function

#Region "esmt/dsn/chunk functions"

    Private Function EsmtpRemoveAnyParms(ByVal strMailFrom As String) As String
        Dim strCleaned As String
        strCleaned = Token(strMailFrom, ">")
        If StrComp(Left(Trim(strCleaned), 1), "<", CompareMethod.Binary) = 0 Then strCleaned = strCleaned & ">"
        Return strCleaned
    End Function

    ''' <summary>
    ''' Returns the value of an ESMTP parameter, matching the keyword case-insensitively. The
    ''' keyword must be preceded by a space. Example: "&lt;a@b&gt; RET=HDRS ENVID=x1" with "ENVID"
    ''' drops everything up to " ENVID=" and returns "x1", which ends at the next space or at the
    ''' end. A missing keyword gives an empty string.
    ''' </summary>
    Private Function EsmtpGetParmValue(ByVal strLine As String, ByVal strKW As String) As String
        Dim strVal As String
        Call Token(strLine, " " & strKW & "=", CompareMethod.Text)
        If Len(strLine) > 0 Then
            strVal = Token(strLine, " ")
        Else
            strVal = String.Empty
        End If
        Return strVal
    End Function

    Private Function EsmtpRemoveParm(ByVal strLine As String, ByVal strKW As String) As String
        Dim strParms As String
        strParms = Token(strLine, " " & strKW & "=", CompareMethod.Text)
        If Len(strLine) > 0 Then
            Token(strLine, " ")
            If Len(strLine) > 0 Then strParms = strParms & " " & strLine
        End If
        Return strParms
    End Function

#End Region

#Region "smtp event handling and info, except smtp send direct info"

    ''' <summary>
    ''' Every command is echoed to the host. During login, the AUTH line is also parsed to learn
    ''' which mechanism the library chose.
    ''' </summary>
    Private Sub moSmtpCli_CommandSent(ByVal sender As Object, ByVal e As Rebex.Net.SmtpCommandSentEventArgs) Handles moSmtpCli.CommandSent
        RaiseEvent EDataSent(e.Command)
        If mfAuthenticationInProgress Then GetAuthenticationMethod(e.Command)
    End Sub

    ''' <summary>
    ''' Every reply is echoed first, including empty ones, before the empty check returns.
    ''' </summary>
    Private Sub moSmtpCli_ResponseRead(ByVal sender As Object, ByVal e As Rebex.Net.SmtpResponseReadEventArgs) Handles moSmtpCli.ResponseRead
        RaiseEvent EDataReceived(e.Response)
        If String.IsNullOrEmpty(e.Response) Then Exit Sub
        If mfConnectInProgress Then
            ' Only 250 lines are kept, so the 220 greeting is left out and mstrEsmtpResponse holds
            ' the EHLO capability list.
            If e.Response.StartsWith("250") Then mstrEsmtpResponse &= e.Response & vbCrLf
        End If
        'if last command return change the permanent error code to reason of connection/disconnection
        If (Not e.Response.StartsWith("250")) OrElse (Not mstrServerResponse.StartsWith("4") AndAlso Not mstrServerResponse.StartsWith("5")) Then
            ' A stored 4xx/5xx reply is not replaced by a following 250 reply. Example: after "550
            ' no such user", a later "250 OK" leaves the 550 in place, but a "354" or "221"
            ' replaces it. Any reply replaces a stored reply that is not 4xx/5xx.
            mstrServerResponse = e.Response
        End If
    End Sub

    ''' <summary>
    ''' Parses the first three characters of the last reply. Example: "451 try later" gives 451,
    ''' while an empty reply, one shorter than three characters, or one like "abc" gives 0.
    ''' </summary>
    Private Function GetServerResponseCode() As Integer
        Dim intResp As Integer = 0
        If Not String.IsNullOrEmpty(mstrServerResponse) AndAlso mstrServerResponse.Length >= 3 Then
            If Not Integer.TryParse(mstrServerResponse.Substring(0, 3), intResp) Then
                intResp = 0
            End If
        End If
        Return intResp
    End Function

    ''' <summary>
    ''' Clamped because the COM event carries an Integer while the library reports a larger type.
    ''' </summary>
    Private Sub moSmtpCli_TransferProgress(ByVal sender As Object, ByVal e As Rebex.Net.SmtpTransferProgressEventArgs) Handles moSmtpCli.TransferProgress
        If e.BytesTransferred <= Integer.MaxValue Then
            RaiseEvent EProgress(CInt(e.BytesTransferred))
        Else
            RaiseEvent EProgress(Integer.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Only a move into Disconnected is examined. It is reported as unexpected when it comes from a
    ''' state other than Disconnected or state 1, and neither a disconnect nor a connect of this
    ''' class is running. The debug event is raised with both flags True.
    ''' </summary>
    Private Sub moSmtpCli_StateChanged(ByVal sender As Object, ByVal e As Rebex.Net.SmtpStateChangedEventArgs) Handles moSmtpCli.StateChanged
        Select Case e.NewState
            Case Rebex.Net.SmtpState.Disconnected
                If (e.OldState <> Rebex.Net.SmtpState.Disconnected AndAlso e.OldState <> CType(1, Rebex.Net.SmtpState)) Then
                    If Not mfSmtpDisconnectInProgress And Not mfConnectInProgress Then
                        Dim strServerResponseClean As String = "(not available)"
                        If Not String.IsNullOrEmpty(mstrServerResponse) Then strServerResponseClean = Replace(mstrServerResponse, vbCrLf, String.Empty)
                        RaiseEvent EDebugMsg("Unexpected disconnection. Last server reply: " & strServerResponseClean, True, True)
                    End If
                End If
        End Select
    End Sub

#End Region

#Region "make unique tag functions"

    ''' <summary>
    ''' Checks a tag value character by character. Only ASCII letters, digits, ".", "-", "_" and "#"
    ''' pass, so "a1#" is accepted and "a+b" rejected. An empty value passes because the loop never
    ''' runs.
    ''' </summary>
    Private Function CheckForIllegalCharsInTag(ByVal strTagVal As String) As Boolean
        For lngI As Integer = 1 To Len(strTagVal)
            Select Case Asc(Mid(strTagVal, lngI, 1))
                Case 48 To 57 ' 0 to 9
                Case 65 To 90 'A to Z
                Case 97 To 122 'a to z
                Case AscW("."), AscW("-"), AscW("_"), AscW("#")
                Case Else
                    Return False
            End Select
        Next lngI
        Return True
    End Function

    Private Function IsSameDomain(ByVal lngAtPos As Integer, ByVal strAddr As String, ByVal strAddrForDomain As String) As Boolean
        Dim strDomain As String = strAddrForDomain
        Call Token(strDomain, "@", CompareMethod.Binary)
        If (lngAtPos + Len(strDomain)) <= Len(strAddr) Then
            Return StrComp(strDomain, Mid(strAddr, lngAtPos + 1, Len(strDomain)), CompareMethod.Text) = 0
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Remove make uniqueTag in email address
    ''' </summary>
    ''' <param name="strTag">Tag for remove. For ex: '-u-'</param>
    ''' <param name="strAddr">email address to process</param>
    ''' <returns>true if strAddr contains strTag (followed by the tag value) before the domain part;
    ''' strAddr is then returned without tag and tag value</returns>
    ''' <remarks>can work on an empty string but have to replace us doing first and third check in caller function</remarks>
    Private Function CheckAndRemoveMakeUniqueTag(ByVal strTag As String, ByVal fInSenderDomainOnly As Boolean, ByRef strAddr As String, ByVal strAddrForDomain As String) As Boolean
        ' An empty tag disables removal. Callers also skip the call entirely when
        ' PstrMakeUniqueTag is empty.
        If (Len(strTag) = 0) Then Return False

        ' Only the first occurrence of the tag is considered, and an "@" must follow it. The value
        ' between the tag and the "@" may be at most 10 characters long.
        Dim lngStartTag As Integer = InStr(1, strAddr, strTag, CompareMethod.Binary)
        If lngStartTag <= 0 Then Return False
        Dim lngAtPos As Integer = InStr(lngStartTag, strAddr, "@", CompareMethod.Binary)
        If lngAtPos <= 0 Or lngAtPos <= lngStartTag Then Return False
        If (lngAtPos - lngStartTag - Len(strTag)) > 10 Then Return False

        Dim strTagVal As String = Mid(strAddr, lngStartTag + Len(strTag), lngAtPos - lngStartTag - Len(strTag))
        Dim fDo As Boolean = True
        If fDo Then fDo = CheckForIllegalCharsInTag(strTagVal)
        If fDo And fInSenderDomainOnly Then fDo = IsSameDomain(lngAtPos, strAddr, strAddrForDomain)
        If fDo Then
            strAddr = Left(strAddr, lngStartTag - 1) & Right(strAddr, Len(strAddr) - lngAtPos + 1)
        End If
        Return fDo
    End Function

    ''' <summary>
    ''' return true if Rebex object oSmtpCli has DSN capacity
    ''' </summary>
    ''' <param name="oSmtpCli"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SmtpServerSupportsDSN(ByVal oSmtpCli As Smtp) As Boolean
        ' Shared so that both the connected client and the send direct client can be queried. A
        ' missing client reports no DSN support.
        If oSmtpCli Is Nothing Then Return False
        Return (oSmtpCli.SupportedExtensions And Rebex.Net.SmtpExtensions.DeliveryStatusNotification) = Rebex.Net.SmtpExtensions.DeliveryStatusNotification
    End Function

#End Region

#Region "connect / disconnect functions"

    ''' <summary>
    ''' The library client exists from construction, so properties that read moSmtpCli can be used
    ''' before the first M_Connect.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Create_object()
    End Sub

    ''' <summary>
    ''' Cree un nouvel objet moSmtpCli. Doit etre appele au New et au Disconnect.
    ''' si objet deja present, ne fais rien
    ''' </summary>
    Private Sub Create_object()
        'creates new object
        moSmtpCli = New Rebex.Net.Smtp()
        ' Permits an empty envelope sender "<>", which is used for delivery reports. The method
        ' always builds a new client. Because moSmtpCli is declared WithEvents, assigning it moves
        ' every Handles moSmtpCli handler to the new instance.
        moSmtpCli.Settings.AllowNullSender = True
        mfSmtpDisconnectInProgress = False
    End Sub

    ''' <summary>
    ''' Reads the mechanism name from an AUTH command. Example: "AUTH PLAIN AGJv" has its next space
    ''' at index 10, so Substring(5, 5) is "PLAIN". For "AUTH LOGIN" with no further space, the end
    ''' is the string length. An unlisted name is recorded as Unknown.
    ''' </summary>
    Private Sub GetAuthenticationMethod(ByVal strCommandSent As String)
        'Commandsent example: AUTH PLAIN <base64 string>
        If Not strCommandSent.StartsWith("AUTH ") Then Exit Sub
        Dim intIndexEndMethodName As Integer = strCommandSent.IndexOf(" "c, 5)
        If intIndexEndMethodName < 0 Then intIndexEndMethodName = strCommandSent.Length
        Dim strMethodName As String = strCommandSent.Substring(5, intIndexEndMethodName - 5)
        Select Case strMethodName
            Case "CRAM-MD5"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.CramMD5
            Case "DIGEST-MD5"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.DigestMD5
            Case "PLAIN"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.Plain
            Case "LOGIN"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.Login
            Case "NTLM"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.Ntlm
            Case "GSSAPI"
                mSmtpAuthMethodUsed = Rebex.Net.SmtpAuthentication.GssApi
            Case Else
                mSmtpAuthMethodUsed = CType(LannetraSmtpAuthentication.Unknown, Rebex.Net.SmtpAuthentication)
        End Select
    End Sub

    ''' <summary>
    ''' Starts an asynchronous connect. True only means the request was accepted; the real outcome
    ''' arrives later through EConnectDone, raised from AsyncConnectDone or LoginDone. M_Send must
    ''' wait for a successful EConnectDone, because it uses the client and the CMsgSendParms
    ''' prepared here.
    ''' </summary>
    Public Function M_Connect(ByVal strHeloDomain As String, ByVal strServer As String, ByVal intPort As Integer, ByVal enuSSLOption As SSLOption, ByVal strLogin As String, ByVal strPwd As String, ByVal enumAuth As LannetraSmtpAuthentication, ByVal intTimeout_secs As Integer, ByRef strErrMsg As String) As Boolean
        mfInSendDirectMode = False
        'objParms : interchange object. stores (and returns) local info on send operation  
        Dim objParms As New oclVBSmtpParms(String.Empty, String.Empty, False)
        ' A fresh client is built when none exists or the current one is in state 6, the state
        ' that RebexSendMsgDone also treats as a disposed client.
        If moSmtpCli Is Nothing OrElse moSmtpCli.State = CType(6, Rebex.Net.SmtpState) Then
            'O: Object initialization in disconnect function has been skipped. 
            'Or was in connection - disconnection process
            moSmtpCli = Nothing
            Create_object()
        End If
        moMsgSendParms = Nothing
        moMsgSendParms = New CMsgSendParms()
        ' These settings must be in place before M_InitSmtpCli below, which reads the timeout,
        ' HELO domain and trace settings from this object.
        moMsgSendParms.PintTimeoutNormal_secs = intTimeout_secs
        moMsgSendParms.PstrHeloDomain = strHeloDomain
        moMsgSendParms.PenumTraceOption = PTraceOption
        moMsgSendParms.PstrTraceFile = PTraceFile
        moMsgSendParms.PenuSSLOption = enuSSLOption
        mfAbortInProgress = False

        ' Passes moLogWriterEvent ByRef, so with TraceOption.ToEvent the new event writer is
        ' stored in this WithEvents field, and its ETrace reaches moLogWriterEvent_ETrace.
        moMsgSendParms.M_InitSmtpCli(moSmtpCli, moLogWriterEvent)
        mstrServer = strServer
        mintPort = intPort

        ' With no authentication the login is left empty. That is what makes AsyncConnectDone skip
        ' BeginLogin and go straight to LoginDone. The Auto value stored here is then never used.
        If enumAuth = LannetraSmtpAuthentication.None Then
            'Choosen option: No authentication
            objParms.PstrLogin = String.Empty
            objParms.PstrPwd = String.Empty
            objParms.PenumSmtpAuth = Rebex.Net.SmtpAuthentication.Auto
        Else
            If String.IsNullOrEmpty(strLogin) Then
                strErrMsg = "Connect/Sync: Username required for login"
                Return False
            Else
                objParms.PstrLogin = strLogin
                objParms.PstrPwd = strPwd
                ' The caller's authentication choice is stored in the library's enum by numeric
                ' value, which relies on the matching numbering in LannetraSmtpAuthentication.
                objParms.PenumSmtpAuth = enumAuth
            End If
        End If

        mfConnectInProgress = True
        mfAuthenticationInProgress = False
        ' Reset to None so that LoginMethodUsed reports an empty string when no AUTH command is
        ' sent during this connect.
        mSmtpAuthMethodUsed = CType(LannetraSmtpAuthentication.None, Rebex.Net.SmtpAuthentication)
        mstrEsmtpResponse = String.Empty
        mstrSmtpSSLConnectionInfo = String.Empty
        Dim enumSsl As SslMode = SslMode.None
        ' enumSsl starts as None and is handed ByRef, together with the client settings and the
        ' two allow-all flags, to SmtpSettingsFromSslOption before BeginConnect uses it.
        SmtpSettingsFromSslOption(enuSSLOption, objParms, enumSsl, strErrMsg, moSmtpCli.Settings, PSslAllowAllSuites, PSslAllowAllVersions)
        Try
            ' objParms travels as the async state and comes back as asyncResult.AsyncState in
            ' AsyncConnectDone, which reads the login data and certificate result from it.
            Rebex.Legacy.SmtpExtensions.BeginConnect(moSmtpCli, mstrServer, mintPort, enumSsl, AddressOf AsyncConnectDone, objParms)
            Return True
        Catch ex As Exception
            mfConnectInProgress = False
            ' A synchronous failure means no callback will run, so the connect flag is cleared
            ' here and the error goes to the caller instead of EConnectDone.
            strErrMsg = SmtpExceptionErrMsg(ex, "Connect/Sync", mstrServerResponse, False)
            Return False
        End Try
    End Function

    Private mstrSmtpSSLConnectionInfo As String = String.Empty
    ''' <summary>
    ''' Holds the per-connect parameter object, so the certificate analysis text written by Verify
    ''' can be read back from the same object by AsyncConnectDone after EndConnect.
    ''' </summary>
    Friend Class CCertVerifier
        Implements ICertificateVerifier
        Private moSmtpParms As oclVBSmtpParms

        Public Sub New(ByVal oSmtpParms As oclVBSmtpParms)
            moSmtpParms = oSmtpParms
        End Sub

        ''' <summary>
        ''' Accept is returned for valid and invalid chains alike. For an invalid chain, the text
        ''' from oclVBLannetraCertVerifAnalyzeResult.Analyze is stored in PstrSslCertCheckResult.
        ''' </summary>
        Public Function Verify(ByVal socket As TlsSocket, ByVal commonName As String, ByVal certChain As Rebex.Security.Certificates.CertificateChain) As TlsCertificateAcceptance Implements ICertificateVerifier.Verify
            Dim validation_result As Rebex.Security.Certificates.ValidationResult = _
                certChain.Validate(commonName, 0)
            Dim enumAcceptance As TlsCertificateAcceptance

            If (validation_result.Valid) Then
                ' certificate OK, connection will be established
                Return TlsCertificateAcceptance.Accept
            End If
            ' certificate not trusted, error is logged
            ' connection is established, but the error is reported
            ' to SSLClientConnect function caller through moSmtpParms.PstrSslCertCheckResult
            moSmtpParms.PstrSslCertCheckResult = oclVBLannetraCertVerifAnalyzeResult.Analyze(validation_result, enumAcceptance, socket)
            Return TlsCertificateAcceptance.Accept
        End Function
    End Class

    ''' <summary>
    ''' Connect callback. It clears the connect flag so ResponseRead stops collecting EHLO lines,
    ''' captures TLS info, completes the connect, then either starts login or finishes through
    ''' LoginDone. EConnectDone is raised once along whichever path ends the attempt, and failures
    ''' are not reported while mfAbortInProgress is True.
    ''' </summary>
    Private Sub AsyncConnectDone(ByVal asyncResult As IAsyncResult)
        Dim objParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        mfConnectInProgress = False
        'get Ssl connection info, must be executed after connection, even after connection failure.
        Try
            If moSmtpCli.TlsSocket IsNot Nothing AndAlso moSmtpCli.TlsSocket.Cipher IsNot Nothing Then
                mstrSmtpSSLConnectionInfo = moSmtpCli.TlsSocket.Cipher.ToString
            End If
        Catch ex As Exception
            'security exception is possible, even if connection is successful (.NET version dependent, I assume).
            mstrSmtpSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
        End Try
        Try
            ' EndConnect raises any connect failure here. The welcome text is kept on the
            ' parameter object, and a certificate problem recorded during the handshake is
            ' reported as a debug message flagged as always shown.
            objParms.PWelcome = Rebex.Legacy.SmtpExtensions.EndConnect(moSmtpCli, asyncResult)
            If Not String.IsNullOrEmpty(objParms.PstrSslCertCheckResult) Then
                RaiseEvent EDebugMsg(objParms.PstrSslCertCheckResult, True, False)
            End If
        Catch ex As Exception
            If Not mfAbortInProgress Then
                RaiseEvent EConnectDone(False, String.Empty, SmtpExceptionErrMsg(ex, "Connect", mstrServerResponse, False))
            End If
            Exit Sub
        End Try
        Try
            ' An empty login means M_Connect chose no authentication.
            If String.IsNullOrEmpty(objParms.PstrLogin) Then
                LoginDone(objParms, Nothing)
            Else
                ' The flag must be raised before BeginLogin, otherwise the AUTH command would pass
                ' CommandSent without being parsed.
                mfAuthenticationInProgress = True
                Rebex.Legacy.SmtpExtensions.BeginLogin(moSmtpCli, objParms.PstrLogin, objParms.PstrPwd, objParms.PenumSmtpAuth, AddressOf AsyncLogindone, objParms)
            End If
        Catch ex As Exception
            mfAuthenticationInProgress = False
            If Not mfAbortInProgress Then
                RaiseEvent EConnectDone(False, String.Empty, SmtpExceptionErrMsg(ex, "Login/Sync", mstrServerResponse, False))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Compares the stored library value numerically with the custom markers. Example: a PLAIN
    ''' login stored as the library's Plain is returned as "Plain" through the enum's ToString;
    ''' Unknown gives "unknown", and None gives an empty string.
    ''' </summary>
    Private Function LoginMethodUsed() As String
        Select Case mSmtpAuthMethodUsed
            Case LannetraSmtpAuthentication.Unknown
                Return "unknown"
            Case LannetraSmtpAuthentication.None
                Return String.Empty
            Case Else
                Return mSmtpAuthMethodUsed.ToString
        End Select
    End Function

    ''' <summary>
    ''' Raises EConnectDone with the mechanism used. On success it passes the last server reply, for
    ''' example the reply to AUTH or EHLO; on failure it passes a formatted error.
    ''' </summary>
    Private Sub LoginDone(ByVal oSmtpParms As oclVBSmtpParms, ByVal ex As System.Exception)
        'oSmtpParms is not used in this func but who knows, i keep the param in case of future use.
        If Not mfAbortInProgress Then
            If ex Is Nothing Then
                RaiseEvent EConnectDone(True, LoginMethodUsed(), mstrServerResponse)
            Else
                RaiseEvent EConnectDone(False, LoginMethodUsed(), SmtpExceptionErrMsg(ex, "Connect/LoginDone", mstrServerResponse, False))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The authentication flag is lowered first, so no later command is mistaken for part of the
    ''' login.
    ''' </summary>
    Private Sub AsyncLogindone(ByVal asyncResult As IAsyncResult)
        mfAuthenticationInProgress = False
        Dim objParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)

        Try
            Rebex.Legacy.SmtpExtensions.EndLogin(moSmtpCli, asyncResult)
            LoginDone(objParms, Nothing)
        Catch Ex As Exception
            LoginDone(objParms, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts an asynchronous QUIT. True means only that it started; EDisconnectDone follows from
    ''' AsyncDisconnectDone. The in-progress flag is set first so that StateChanged does not report
    ''' this drop as unexpected.
    ''' </summary>
    Public Function M_Disconnect(ByRef strErrMsg As String) As Boolean
        Dim objParms As New oclVBSmtpParms
        mfSmtpDisconnectInProgress = True
        mfAbortInProgress = False

        Try
            Rebex.Legacy.SmtpExtensions.BeginDisconnect(moSmtpCli, AddressOf AsyncDisconnectDone, Nothing)
            strErrMsg = String.Empty
            Return True
        Catch ex As Exception
            strErrMsg = SmtpExceptionErrMsg(ex, "Disconnect", mstrServerResponse, False)
            ' On a synchronous failure no callback will run, so the client is disposed here. Any
            ' error from Dispose is ignored.
            Try : moSmtpCli.Dispose() : Catch : End Try
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Completes the disconnect and reports it, then clears the in-progress flag and disposes the
    ''' client. M_Connect checks the client's state next time and builds a new client when needed.
    ''' </summary>
    Private Sub AsyncDisconnectDone(ByVal asyncResult As IAsyncResult)
        Dim objParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        Try
            Dim strServerResponse As String = Rebex.Legacy.SmtpExtensions.EndDisconnect(moSmtpCli, asyncResult)
            RaiseEvent EDisconnectDone(True, strServerResponse)
        Catch exc As Exception
            Try : RaiseEvent EDisconnectDone(False, SmtpExceptionErrMsg(exc, "Disconnect", mstrServerResponse, False)) : Catch : End Try
        End Try
        mfSmtpDisconnectInProgress = False
        'unable to execute moSmtpCli.Close() to force disconnection (error raised 'An asynchronous operation is already in progress')
        'moSmtpCliClose is executed by Disconnect object. Bug in Rebex code ?
        'Thus I must call Dispose to force object disconnection.
        Try
            moSmtpCli.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reset de la connexion courante
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub M_CloseImmediate()
        'split with the 2 interface types. In future smtp service and interface would be one.
        If mfInSendDirectMode AndAlso moSendToDomains IsNot Nothing Then
            moSendToDomains.M_SendToDomainsStop()
            Exit Sub
        End If
        ' During a transfer a 499 reply is stored first, so if the pending send then fails,
        ' GetServerResponseCode yields 499 for the recipient results.
        If moSmtpCli.State = CType(3, Rebex.Net.SmtpState) Then
            mstrServerResponse = "499 send mail operation has been cancelled by smtp client"
        End If
        moSmtpCli.Dispose()
    End Sub

#End Region

#Region "Send functions"

#Region "smtp send utility, return parm"
    Private Class mivitixVBSmtpParms_obsolete
        Public PSender As String
        Public PRcptTo As String
        Public PResult As Boolean = True
        Public PTotalSent As Integer = 0
        Public PWelcome As String
        Public PLogonMsg As String
        Public PstrSslCertCheckResult As String = String.Empty

        Public PstrLogin As String = String.Empty
        Public PstrPwd As String = String.Empty
        Public PenumSmtpAuth As Rebex.Net.SmtpAuthentication
    End Class

#End Region

#Region "envelope to raw info"

    ''' <summary>
    ''' One envelope recipient with its SMTP reply. PfOK starts True and is only set False by a
    ''' rejection, a send error or the send direct "pending" marker.
    ''' </summary>
    Private Class CEnvelopeRcptTo
        Public Property PstrAddrSmtp As String = String.Empty
        Public Property PstrResult As String = String.Empty
        Public Property PfOK As Boolean = True

        Friend ReadOnly Property PstrAddrSmtpNoBrackets() As String
            Get
                If String.IsNullOrEmpty(PstrAddrSmtp) Then Return String.Empty
                Return PstrAddrSmtp.Trim("<"c, ">"c)
            End Get
        End Property

        Friend ReadOnly Property PstrDomainOnly() As String
            Get
                Dim strAddr As String = PstrAddrSmtpNoBrackets
                If String.IsNullOrEmpty(strAddr) Then Return String.Empty
                Dim strComponents As String() = strAddr.Split(New Char() {"@"c}, StringSplitOptions.RemoveEmptyEntries)
                If strComponents.Length <= 1 Then Return String.Empty
                Return strComponents(strComponents.Length - 1)
            End Get
        End Property

        ''' <summary>
        ''' Example: "451 4.7.1 try later" gives True, while "550 no user" or text not starting with
        ''' three digits gives False. Send direct uses this to decide whether the overall result is
        ''' a temporary failure.
        ''' </summary>
        Friend ReadOnly Property PfHas4xxResult() As Boolean
            Get
                If String.IsNullOrEmpty(PstrResult) OrElse PstrResult.Length < 3 Then Return False
                Dim lngCode As Integer = 0
                If Integer.TryParse(PstrResult.Substring(0, 3), lngCode) Then
                    Return lngCode >= 400 And lngCode <= 499
                Else
                    Return False
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' SSLCheckCertificate (256) is a flag bit that can be combined with a base mode.
    ''' ConnectToSmtpServer masks it off before comparing, so SSLExplicit Or SSLCheckCertificate
    ''' (258) still counts as SSLExplicit (2). The alias names give several spellings for the same
    ''' numeric values.
    ''' </summary>
    Public Enum SSLOption
        NoSSL = 0
        SSLImplicit = 1
        SSLExplicit = 2
        SSLCheckCertificate = 256
        SSLNone = NoSSL
        SSLAllowUnsecuredMode = SSLCheckCertificate
        None = NoSSL
        NO_SSL = NoSSL
        Off = NoSSL
        Auto = NoSSL
        USE_SSL = SSLImplicit
        Implicit = SSLImplicit
        Explicit = SSLImplicit
        USE_STARTTLS = SSLExplicit
        Ssl = SSLExplicit
        ExplicitTLS12 = SSLExplicit
        AUTH_NO_CERTIF_VALIDATION = SSLCheckCertificate
    End Enum

    ''' <summary>
    ''' Everything one send needs: the loaded message, the cleaned envelope sender and recipients,
    ''' the DSN settings, timeouts, trace settings and the SSL option. The same instance configures
    ''' the library client through M_InitSmtpCli (per connection) and M_InitSmtpCli4Msg (per
    ''' message).
    ''' </summary>
    Private Class CMsgSendParms
        Public Property PMailFrom As String
        Public Property PlistEnvelopeRcptTos As List(Of CEnvelopeRcptTo)
        Public Property PMsg As MailMessage
        ''' <summary>
        ''' In seconds. M_InitSmtpCli multiplies it by 1000, and RebexSendMsgDone restores it after
        ''' a send whose timeout was raised.
        ''' </summary>
        Public Property PintTimeoutNormal_secs As Integer = 120
        Public Property PsmtpCliDSNOrigMsgMethod As Rebex.Net.DeliveryStatusNotificationOriginalMessageMethod
        Public Property PSmtpCliDSN As Rebex.Net.DeliveryStatusNotificationConditions
        Public Property PfEnableChunking As Boolean = True
        Public Property PstrHeloDomain As String = String.Empty
        Public Property PenumTraceOption As TraceOption = TraceOption.None
        Public Property PstrTraceFile As String = String.Empty
        Public Property PintSendTimeout_secs As Integer = 300 'remote smtp server inactivity
        Public Property PenuSSLOption As SSLOption = SSLOption.NoSSL

        ''' <summary>
        ''' Must run before ParseAndCleanEnvelopeFrom and ParseAndCleanRcptTos, because it creates
        ''' the message they write to and the recipient list they fill. It also resets the DSN
        ''' settings to 0, so a previous send leaves nothing behind. A missing or unreadable file
        ''' throws from Load.
        ''' </summary>
        Public Sub M_InitMsg(ByVal strMsgFile As String)
            PMsg = New MailMessage
            PMsg.Options = PMsg.Options Or CType(2, MimeOptions)
            PMsg.Load(strMsgFile)
            PMailFrom = String.Empty
            PlistEnvelopeRcptTos = New List(Of CEnvelopeRcptTo)
            PsmtpCliDSNOrigMsgMethod = CType(0, Rebex.Net.DeliveryStatusNotificationOriginalMessageMethod)
            PSmtpCliDSN = CType(0, Rebex.Net.DeliveryStatusNotificationConditions)
        End Sub

        Friend Sub M_InitSmtpCli(ByVal oSmtpCli As Smtp, ByRef oLogWriterEvent As oclVBLannetraLogwriterEvent)
            ' Sets the timeout, the HELO domain if one is given, and the enabled extension set,
            ' then clears the Chunking bit from that set. Per-message adjustments follow later in
            ' M_InitSmtpCli4Msg.
            oSmtpCli.Timeout = Me.PintTimeoutNormal_secs * 1000
            If Not String.IsNullOrEmpty(PstrHeloDomain) Then oSmtpCli.ClientDomain = PstrHeloDomain
            oSmtpCli.EnabledExtensions = CType(2031631, Rebex.Net.SmtpExtensions)
            oSmtpCli.EnabledExtensions = oSmtpCli.EnabledExtensions And (Not Rebex.Net.SmtpExtensions.Chunking)

            ' A file trace needs a file name. With an empty name the method exits and leaves
            ' whatever writer the client already had. ToEvent creates a new event writer and
            ' returns it through the ByRef argument.
            Select Case PenumTraceOption
                Case TraceOption.ToFileHexencode
                    If String.IsNullOrEmpty(PstrTraceFile) Then Exit Sub
                    oSmtpCli.LogWriter = New FileLogWriter(PstrTraceFile, CType(10, LogLevel))
                Case TraceOption.ToFileCleartext
                    If String.IsNullOrEmpty(PstrTraceFile) Then Exit Sub
                    oSmtpCli.LogWriter = New oclVBLannetraLogwriterClear(PstrTraceFile, False)
                Case TraceOption.ToEvent
                    oLogWriterEvent = New oclVBLannetraLogwriterEvent()
                    oSmtpCli.LogWriter = oLogWriterEvent
                Case TraceOption.None
            End Select
        End Sub

        ''' <summary>
        ''' Applies the DSN return method and conditions parsed from the envelope. It must run after
        ''' ParseAndCleanEnvelopeFrom and ParseAndCleanRcptTos, and before the library sends the
        ''' message.
        ''' </summary>
        Friend Sub M_InitSmtpCli4Msg(ByVal oSmtpCli As Smtp)
            oSmtpCli.DeliveryStatusNotificationOriginalMessageMethod = PsmtpCliDSNOrigMsgMethod
            oSmtpCli.DeliveryStatusNotificationConditions = PSmtpCliDSN
            If Not PfEnableChunking Then oSmtpCli.EnabledExtensions = oSmtpCli.EnabledExtensions And (Not Rebex.Net.SmtpExtensions.Chunking)
        End Sub

        Public ReadOnly Property PstrEnvelopeRctpTos() As String
            Get
                Return MakeCommaSeparatedListOfRecipients(PlistEnvelopeRcptTos)
            End Get
        End Property

        Private Function RemoveBrackets(ByVal strSmtpAddr As String) As String
            If String.IsNullOrEmpty(strSmtpAddr) Then Return strSmtpAddr
            Return strSmtpAddr.Trim("<"c, ">"c)
        End Function

        ''' <summary>
        ''' Matches the address case-insensitively against each stored recipient with its brackets
        ''' removed. Only the first match is updated, so with duplicate recipients only the first
        ''' copy gets the reply. It returns False when no recipient matches.
        ''' </summary>
        Public Function SetRcptToResult(ByVal strSmtpAddr As String, ByVal strSmtpResponse As String, ByVal fOK As Boolean) As Boolean
            For Each oEnvelopeRcptTo As CEnvelopeRcptTo In PlistEnvelopeRcptTos
                If String.Compare(strSmtpAddr, RemoveBrackets(oEnvelopeRcptTo.PstrAddrSmtp), True) = 0 Then
                    oEnvelopeRcptTo.PfOK = fOK
                    oEnvelopeRcptTo.PstrResult = CleanMultilineErrMsg(strSmtpResponse)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Sets the same outcome on every recipient, overwriting earlier per-recipient results. The
        ''' text is stored as given, without multi-line cleanup.
        ''' </summary>
        Friend Sub SetRcptToResult(ByVal strSmtpResponse As String, ByVal fOK As Boolean)
            For Each oEnvelopeRcptTo As CEnvelopeRcptTo In PlistEnvelopeRcptTos
                oEnvelopeRcptTo.PfOK = fOK
                oEnvelopeRcptTo.PstrResult = strSmtpResponse
            Next
        End Sub

        ''' <summary>
        ''' An empty recipient list gives False.
        ''' </summary>
        Public ReadOnly Property PHasValidRecipients() As Boolean
            Get
                For Each oEnvelopeRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oEnvelopeRcptTo.PfOK Then Return True
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property PHasInvalidRecipients() As Boolean
            Get
                For Each oEnvelopeRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If Not oEnvelopeRcptTo.PfOK Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The array is sized Count - 1, so an empty list produces a zero-length array rather than
        ''' an error.
        ''' </summary>
        Public ReadOnly Property ParrRcptToResults() As String()
            Get
                Dim arrstrRcptTo(Me.PlistEnvelopeRcptTos.Count - 1) As String
                Dim lngI As Integer = 0
                For Each oEnvelopeRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oEnvelopeRcptTo.PfOK Then
                        arrstrRcptTo(lngI) = String.Empty
                    ElseIf String.IsNullOrEmpty(oEnvelopeRcptTo.PstrResult) Then
                        arrstrRcptTo(lngI) = "(has not been tried, or server response not available)"
                    Else
                        arrstrRcptTo(lngI) = oEnvelopeRcptTo.PstrResult
                    End If
                    lngI += 1
                Next
                Return arrstrRcptTo
            End Get
        End Property

        Public ReadOnly Property PstrValidRecips() As String
            Get
                Dim strValidRecips As String = String.Empty
                For Each oEnvelopeRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oEnvelopeRcptTo.PfOK Then strValidRecips &= RemoveBrackets(oEnvelopeRcptTo.PstrAddrSmtp) & ", "
                Next
                If Not String.IsNullOrEmpty(strValidRecips) Then _
                    strValidRecips = strValidRecips.Substring(0, strValidRecips.Length - ", ".Length)
                Return strValidRecips
            End Get
        End Property

        Public Function GetTraceFileWriteErr(ByVal oSmtpCli As Smtp) As String
            If TypeOf oSmtpCli.LogWriter Is oclVBLannetraLogwriterClear Then
                Return CType(oSmtpCli.LogWriter, oclVBLannetraLogwriterClear).P_strErrMsg
            Else
                Return String.Empty
            End If
        End Function

    End Class

    Private Shared Function MakeCommaSeparatedListOfRecipients(ByVal listEnvelopeRctpTos As List(Of CEnvelopeRcptTo)) As String
        Dim strEnvelopetos As String = String.Empty
        For Each oEnvelopeRcptTo As CEnvelopeRcptTo In listEnvelopeRctpTos
            strEnvelopetos &= oEnvelopeRcptTo.PstrAddrSmtp & ","
        Next
        Return strEnvelopetos.Trim(","c)
    End Function

#End Region

#Region "domain info class"

    ''' <summary>
    ''' A group of envelope recipients sharing one domain. It holds the server finally used and
    ''' whether that server offered DSN. The recipient objects are the same instances as in
    ''' CMsgSendParms, so results set here are visible through the outer class's recipient
    ''' properties.
    ''' </summary>
    Private Class CDomain
        Public PstrDomainName As String
        Public PstrSmtpServer As String = String.Empty
        Public PlistRecipients As New List(Of CEnvelopeRcptTo)
        Public PfServerSupportsDSN As Boolean = False
        ' used in Send Direct only
        Public PstrSSLConnectionInfo As String

        Friend ReadOnly Property PstrEnvelopetoRcptTos() As String
            Get
                Return MakeCommaSeparatedListOfRecipients(PlistRecipients)
            End Get
        End Property

        Private mstrSearchEnvToClean As String

        ''' <summary>
        ''' mstrSearchEnvToClean carries the search key into FindRecipient, because List.Find's
        ''' predicate receives only the item. It returns False when the address is not in this
        ''' domain's group.
        ''' </summary>
        Friend Function SetRcptToResult(ByVal strSmtpAddr As String, ByVal strSmtpResponse As String, ByVal fOK As Boolean) As Boolean
            mstrSearchEnvToClean = strSmtpAddr
            Dim oRcptTo As CEnvelopeRcptTo = PlistRecipients.Find(AddressOf FindRecipient)
            If oRcptTo Is Nothing Then Return False
            oRcptTo.PfOK = fOK
            oRcptTo.PstrResult = CleanMultilineErrMsg(strSmtpResponse)
            Return True
        End Function

        ''' <summary>
        ''' With fOnlyIfEmpty True, recipients that already hold a reply, such as one recorded by
        ''' RejectedRecipient, keep it. A session-wide error then only fills the recipients that
        ''' have no specific answer yet.
        ''' </summary>
        Friend Sub SetRcptToResult(ByVal strSmtpResponse As String, ByVal fOK As Boolean, ByVal fOnlyIfEmpty As Boolean)
            For Each oRcptTo As CEnvelopeRcptTo In PlistRecipients
                If fOnlyIfEmpty AndAlso Not String.IsNullOrEmpty(oRcptTo.PstrResult) Then Continue For
                oRcptTo.PfOK = fOK
                oRcptTo.PstrResult = strSmtpResponse
            Next
        End Sub

        Private Function FindRecipient(ByVal oEnvTo As CEnvelopeRcptTo) As Boolean
            Return String.Compare(mstrSearchEnvToClean, oEnvTo.PstrAddrSmtpNoBrackets, True) = 0
        End Function

        ''' <summary>
        ''' Only failed recipients whose reply starts with a 4xx code count.
        ''' </summary>
        Friend ReadOnly Property P_f4xxResultExist() As Boolean
            Get
                For Each oRcptTo As CEnvelopeRcptTo In PlistRecipients
                    If Not oRcptTo.PfOK AndAlso oRcptTo.PfHas4xxResult Then Return True
                Next
                Return False
            End Get
        End Property

    End Class

    Private Class CDomainList
        Private mlistDomains As New List(Of CDomain)

        Public Sub New(ByVal listRcptTos As List(Of CEnvelopeRcptTo))
            For Each oRcptTo As CEnvelopeRcptTo In listRcptTos
                Dim strDomain As String = oRcptTo.PstrDomainOnly
                If String.IsNullOrEmpty(strDomain) Then Continue For
                Dim oDomain As CDomain = AlreadyInList(strDomain)
                If oDomain Is Nothing Then
                    AddToList(oRcptTo)
                Else
                    oDomain.PlistRecipients.Add(oRcptTo)
                End If
            Next
        End Sub

        Public ReadOnly Property PlistDomains() As List(Of CDomain)
            Get
                Return mlistDomains
            End Get
        End Property

        Private mstrDomainFind As String

        Private Function AlreadyInList(ByVal strDomain As String) As CDomain
            If String.IsNullOrEmpty(strDomain) Then Return Nothing
            mstrDomainFind = strDomain
            Return mlistDomains.Find(AddressOf FindDomain)
        End Function

        Private Function FindDomain(ByVal oDomain As CDomain) As Boolean
            Return String.Compare(oDomain.PstrDomainName, mstrDomainFind, True) = 0
        End Function

        Private Sub AddToList(ByVal oRcptTo As CEnvelopeRcptTo)
            Dim oDomain As New CDomain
            oDomain.PstrDomainName = oRcptTo.PstrDomainOnly
            oDomain.PlistRecipients.Add(oRcptTo)
            mlistDomains.Add(oDomain)
        End Sub

        ''' <summary>
        ''' Every grouped recipient starts as failed with "499 pending". A domain that is never
        ''' reached, for example after cancellation, therefore stays a temporary failure and makes
        ''' P_f4xxResultExist True.
        ''' </summary>
        Public Sub M_SetAllResultsToPending()
            For Each oDomain As CDomain In Me.PlistDomains
                oDomain.SetRcptToResult("499 pending", False, False)
            Next
        End Sub

        Friend ReadOnly Property P_f4xxResultExist() As Boolean
            Get
                For Each oDomain As CDomain In Me.PlistDomains
                    If oDomain.P_f4xxResultExist Then Return True
                Next
                Return False
            End Get
        End Property

    End Class

#End Region

#Region "class to call function send direct long operation (several connections, only one send order)"
    ''' <summary>
    ''' Runs send direct on a BackgroundWorker. Domains are handled one after another, each over its
    ''' own connection on port 25, with the domain's MX servers tried in order. Per-domain results
    ''' and byte counts travel back through ReportProgress. Per the BackgroundWorker contract,
    ''' ProgressChanged and RunWorkerCompleted run on the context that called RunWorkerAsync, while
    ''' ESendDirDebugMsg raised inside DoWork runs on the worker thread.
    ''' </summary>
    Private Class CSendToDomains

        ''' <summary>
        ''' One progress report. For DomainDone, PstrMsg is the domain, PstrMsg2 is the server used,
        ''' PlngData is 1 or 0 for DSN support and PfData is the send outcome. For Progress,
        ''' PlngData is the byte count.
        ''' </summary>
        Private Class CProgress
            Public PenumOp As Operation
            Public PstrMsg As String = String.Empty
            Public PstrMsg2 As String = String.Empty
            Public PlngData As Long = 0
            Public PfData As Boolean = False

            Public Enum Operation
                DomainDone
                Progress
            End Enum

        End Class

        Private Class CMsgSendParmsAndDomains
            Public PoDomains As CDomainList
            Public PoMsgSendParms As CMsgSendParms
        End Class

        Public Event ESendDirDone(ByVal fOK As Boolean, ByVal strErrMsg As String)
        Public Event ESendDirDomainDone(ByVal strDomain As String, ByVal strSmtpServer4Domain As String, ByRef fDSN As Boolean, ByVal fSuccess As Boolean)
        Public Event EProgress(ByVal lngBytesSent As Integer)
        Public Event ESendDirDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean)

        Private WithEvents bGround As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' A single library client, reused for every domain and MX server in turn.
        ''' SendMessageAndDisconnect disconnects it after each attempt, and M_SendToDomainsStop
        ''' disposes it.
        ''' </summary>
        Private WithEvents moSmtpCliSendDirect As New Smtp
        ''' <summary>
        ''' The domain currently being sent to, so the RejectedRecipient handler knows where to
        ''' record rejections.
        ''' </summary>
        Private moDomain As CDomain 'SmtpCliSendDirect :current domain

        Private mstrCommandSent As String = String.Empty
        Private mstrServerResponse As String = String.Empty

        Private mfHadCompletedEvent As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Send to list of destination
        ''' </summary>
        ''' <param name="oMsgSendparms"></param>
        ''' <param name="oDomains">list of destination domain</param>
        ''' <returns>true if backgroundworker is reading for service</returns>
        Public Function M_SendToDomains(ByVal oMsgSendparms As CMsgSendParms, ByVal oDomains As CDomainList) As Boolean
            ' Only one run at a time: a busy worker returns False and starts nothing. True only
            ' means the run started, and the final result arrives through ESendDirDone.
            If bGround.IsBusy Then Return False

            mfHadCompletedEvent = False

            bGround.WorkerSupportsCancellation = True
            bGround.WorkerReportsProgress = True

            bGround.RunWorkerAsync(New CMsgSendParmsAndDomains() With {.PoDomains = oDomains, .PoMsgSendParms = oMsgSendparms})
            Return True
        End Function

        ''' <summary>
        ''' A second call while cancellation is still pending does nothing. Disposing the client
        ''' interrupts a blocking connect or send, so the worker reaches its cancellation check
        ''' sooner.
        ''' </summary>
        Public Sub M_SendToDomainsStop()
            If bGround.CancellationPending Then Exit Sub
            bGround.CancelAsync()
            moSmtpCliSendDirect.Dispose()
        End Sub

        Public ReadOnly Property PTraceFileWriteErr() As String
            Get
                If moSmtpCliSendDirect IsNot Nothing AndAlso _
                    TypeOf moSmtpCliSendDirect.LogWriter Is oclVBLannetraLogwriterClear Then
                    Return CType(moSmtpCliSendDirect.LogWriter, oclVBLannetraLogwriterClear).P_strErrMsg
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#Region "work"

        ''' <summary>
        ''' Loops over the domain groups. After each domain it reports DomainDone and, when a cipher
        ''' is known, the TLS info. Cancellation is only checked between domains. e.Result carries
        ''' the parameters so that RunWorkerCompleted can inspect the recipient results.
        ''' </summary>
        Private Sub bGround_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bGround.DoWork
            Try
                Dim oParms As CMsgSendParmsAndDomains = CType(e.Argument, CMsgSendParmsAndDomains)
                For Each oDomain As CDomain In oParms.PoDomains.PlistDomains
                    Dim strErrMsg As String = String.Empty
                    Dim fDone As Boolean = SendToDomain(oParms.PoMsgSendParms, oDomain, strErrMsg)
                    ' IIf evaluates both branches and returns Object, which is converted into the
                    ' Long field as 1 or 0 for DSN support.
                    bGround.ReportProgress(0, New CProgress() With {.PenumOp = CProgress.Operation.DomainDone, .PstrMsg = oDomain.PstrDomainName, .PstrMsg2 = oDomain.PstrSmtpServer, .PlngData = IIf(oDomain.PfServerSupportsDSN, 1, 0), .PfData = fDone})
                    If Not String.IsNullOrEmpty(oDomain.PstrSSLConnectionInfo) Then RaiseEvent ESendDirDebugMsg(String.Format("SSL cipher: {0}", oDomain.PstrSSLConnectionInfo), False)
                    If bGround.CancellationPending Then
                        e.Cancel = True
                        Exit For
                    End If
                Next
                e.Result = oParms
            Catch Ex As Exception
                Try : RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker Dowork, unexpected event: {0}", Ex.Message), True) : Catch : End Try
            End Try
        End Sub

#End Region

#Region "ProgressChanged"

        ''' <summary>
        ''' Reports without a CProgress payload are ignored. Any exception here is turned into a
        ''' debug message so it cannot break the worker's event flow.
        ''' </summary>
        Private Sub bGround_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bGround.ProgressChanged
            Dim oProgress As CProgress = Nothing
            Try
                If e.UserState Is Nothing Then Exit Sub
                oProgress = CType(e.UserState, CProgress)
                Select Case oProgress.PenumOp
                    Case CProgress.Operation.DomainDone
                        ' The DSN flag is compared to 1 and passed ByRef, so the outer handler
                        ' receives it as fSupportsDSN.
                        RaiseEvent ESendDirDomainDone(oProgress.PstrMsg, oProgress.PstrMsg2, oProgress.PlngData = 1, oProgress.PfData)
                        'the third argument (ByRef fDSN As Boolean) allows to change the value supportDSN in the main App
                        'This Argument also allows to save the last DSN value, as the original esmtp class does
                    Case CProgress.Operation.Progress
                        If oProgress.PlngData <= Integer.MaxValue Then
                            RaiseEvent EProgress(CInt(oProgress.PlngData))
                        Else
                            RaiseEvent EProgress(Integer.MaxValue)
                        End If
                End Select
            Catch Ex As Exception
                Try
                    If oProgress Is Nothing Then
                        RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker ProgressChanged, unexpected event: {0}", Ex.Message), True)
                    Else
                        RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker ProgressChanged ({0}), unexpected event: {1}", oProgress.PenumOp, Ex.Message), True)
                    End If
                Catch
                End Try
            End Try
        End Sub

#End Region

#Region "RunWorkerCompleted"

        ''' <summary>
        ''' Checked in order: cancellation, then a worker error, then a missing result object, which
        ''' is reported as success with an empty message. Otherwise the run is reported as failed
        ''' only if some recipient holds a 4xx reply. Example: a domain whose recipients all got
        ''' "550 user unknown" still yields fOK True, because permanent rejections are read per
        ''' recipient through ParrRctpToResults.
        ''' </summary>
        Private Sub bGround_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bGround.RunWorkerCompleted
            If mfHadCompletedEvent Then Return
            mfHadCompletedEvent = True
            'the Complete event is raised twice - second time if the smtp object is disposed
            If e.Cancelled Then
                RaiseEvent ESendDirDone(False, "Send operation has been cancelled by smtp client (bground task)")
            ElseIf e.Error IsNot Nothing Then
                RaiseEvent ESendDirDone(False, String.Format("Error occurred during send operation: {0}", e.Error.Message))
            ElseIf IsNothing(e.Result) Then
                RaiseEvent ESendDirDone(True, String.Empty)
            Else
                Dim oParms As CMsgSendParmsAndDomains = CType(e.Result, CMsgSendParmsAndDomains)
                RaiseEvent ESendDirDone(Not oParms.PoDomains.P_f4xxResultExist, String.Empty)
            End If
        End Sub
#End Region

#Region "helper for errmsg construction"

        ''' <summary>
        ''' Flattens the text to one line and cuts long text. Example: a 200-character message keeps
        ''' its first 149 characters plus "...", 152 characters in all. Empty input gives an empty
        ''' string.
        ''' </summary>
        Private Function PrepErrMsg(ByVal strDefaultErrMsg As String) As String
            If String.IsNullOrEmpty(strDefaultErrMsg) Then Return String.Empty
            strDefaultErrMsg = ReplCrLf(strDefaultErrMsg)
            If strDefaultErrMsg.Length > 150 Then strDefaultErrMsg = strDefaultErrMsg.Substring(0, 149) & "..."
            Return strDefaultErrMsg
        End Function

        ''' <summary>
        ''' Construct error message for this (remote) omtp server
        ''' </summary>
        ''' <param name="strDefaultReplyCode"></param>
        ''' <param name="strDefaultErrMsg"></param>
        ''' <param name="strDefaultExType"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' ok for:  mstrServerResponse is not available.
        ''' KO for: case reply with id = 5xx or 4xx: the description of the server answer is not clean. Must use original description
        ''' OK for cleaned answer, not available answer description. Use error description from code
        ''' </remarks>
        Private Function ConstructSmtpErr(ByVal strDefaultReplyCode As String, ByVal strDefaultErrMsg As String, ByVal strDefaultExType As String) As String
            Dim strErrMsg As String = String.Empty
            If String.IsNullOrEmpty(mstrServerResponse) Then
                'Error occurs before command is sent to server
                Return String.Format("{0} {1} / {2},0", strDefaultReplyCode, PrepErrMsg(strDefaultErrMsg), strDefaultExType)
            ElseIf mstrServerResponse.Chars(0) = "4"c OrElse mstrServerResponse.Chars(0) = "5"c Then
                'Not cleaned answer (original server anser has to be kept as it is a permanent server answer)
                Return PrepErrMsg(mstrServerResponse)
            Else
                'reply is not a permanent error code (4xx or 5xx)
                Return String.Format("{0} {1} / {2}", strDefaultReplyCode, PrepErrMsg(strDefaultErrMsg), strDefaultExType)
            End If
        End Function

#End Region

        'strErrMsg is for trace only - Session id information
        Private Function SendToDomain(ByVal oMsgSendparms As CMsgSendParms, ByVal oDomain As CDomain, ByRef strErrMsg As String) As Boolean
            ' Resolves the domain, then tries each MX server in order. A connect failure moves on
            ' to the next server. Once a server is connected, a successful send or any send error
            ' ends the loop, so only connect failures lead to another MX. Recipients get a DNS or
            ' connection error text when no server could be used at all. The return value is True
            ' only when the message was handed over to a server.
            moDomain = oDomain
            Dim fConnected As Boolean = False
            Dim fCompleted As Boolean = False
            Dim fError As Boolean = False
            oDomain.PfServerSupportsDSN = False

            ' Nothing is passed as the log writer target, which is why M_SendDirect switches the
            ' ToEvent trace option off beforehand.
            oMsgSendparms.M_InitSmtpCli(moSmtpCliSendDirect, Nothing)

            'Resolve domain
            Dim arrstrSmtpServers() As String = {}
            Dim strErrMsgDns As String = String.Empty
            bGround.ReportProgress(0, New CProgress() With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})
            If (ResolveDomain(oDomain.PstrDomainName, arrstrSmtpServers, False, strErrMsgDns)) Then
                For lngSmtpIndex As Integer = 0 To arrstrSmtpServers.Length - 1
                    bGround.ReportProgress(0, New CProgress() With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})
                    fConnected = ConnectToSmtpServer(oMsgSendparms, oDomain, arrstrSmtpServers(lngSmtpIndex), strErrMsg)
                    If fConnected Then
                        fCompleted = SendMessageAndDisconnect(oMsgSendparms, oDomain, strErrMsg, fError)
                        If fCompleted Or fError Then Exit For
                    End If
                Next
                If Not fConnected Then
                    If String.IsNullOrEmpty(mstrServerResponse) Then
                        oDomain.SetRcptToResult("499 No connection could be established to any of the MX servers", False, False)
                    Else
                        ' The loop ran through every server without connecting, so the last array
                        ' entry is the last server tried. Its reply is folded into a 496 text,
                        ' unless that reply is itself 4xx/5xx, in which case ConstructSmtpErr
                        ' returns the reply unchanged.
                        oDomain.SetRcptToResult(ConstructSmtpErr("496", String.Format("{0} / reply from: {1}", mstrServerResponse, arrstrSmtpServers(arrstrSmtpServers.Length - 1)), "nc"), False, False)
                    End If
                End If
            ElseIf String.IsNullOrEmpty(strErrMsgDns) Then
                ' DNS failure without a message gives the permanent 599. A DNS failure with a
                ' message gives the temporary 497 carrying that message.
                oDomain.SetRcptToResult("599 [DNS] Unknown domain. No MX records for domain name", False, False)
            Else
                oDomain.SetRcptToResult(String.Format("497 [DNS] {0}", strErrMsgDns), False, False)
            End If
            Return fCompleted
        End Function

        ''' <summary>
        ''' Resets the command and reply trackers so that error texts refer to this server only. It
        ''' connects on port 25 and upgrades with STARTTLS when possible. On success it clears every
        ''' recipient of the domain to OK with an empty reply, replacing "499 pending" and any
        ''' result from an earlier MX attempt, and records DSN support. Any exception outside the
        ''' TLS block, including in the plain reconnect, makes the server count as not connected.
        ''' </summary>
        Private Function ConnectToSmtpServer(ByVal oMsgSendparms As CMsgSendParms, ByVal oDomain As CDomain, ByVal strSmtpServer As String, ByRef strErrMsg As String) As Boolean
            Dim fConnected As Boolean
            Try
                mstrCommandSent = String.Empty
                mstrServerResponse = String.Empty
                oDomain.PstrSmtpServer = strSmtpServer
                bGround.ReportProgress(0, New CProgress() With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})

                oDomain.PstrSSLConnectionInfo = String.Empty
                moSmtpCliSendDirect.Connect(strSmtpServer, 25)

                'Try to launch TLS
                Try
                    ' STARTTLS is tried only when the server advertises it and the SSL option,
                    ' with the certificate flag masked off, equals SSLExplicit.
                    If ((moSmtpCliSendDirect.SupportedExtensions And Rebex.Net.SmtpExtensions.StartTls) = Rebex.Net.SmtpExtensions.StartTls) And _
                        ((oMsgSendparms.PenuSSLOption And Not SSLOption.SSLCheckCertificate) = SSLOption.SSLExplicit) Then

                        Dim oLoginParms As New oclVBSmtpParms()
                        Dim enumTmp As SslMode = SslMode.None
                        ' SmtpSettingsFromSslOption is called with SSLExplicit and both allow-all
                        ' flags False. Secure then upgrades the already-open plain connection.
                        SmtpSettingsFromSslOption(SSLOption.SSLExplicit, oLoginParms, enumTmp, strErrMsg, moSmtpCliSendDirect.Settings, False, False)
                        moSmtpCliSendDirect.Secure()
                        oDomain.PstrSmtpServer = String.Format("{0} (TLS)", strSmtpServer)
                        Try
                            If moSmtpCliSendDirect.TlsSocket IsNot Nothing AndAlso moSmtpCliSendDirect.TlsSocket.Cipher IsNot Nothing Then
                                oDomain.PstrSSLConnectionInfo = moSmtpCliSendDirect.TlsSocket.Cipher.ToString
                            End If
                        Catch ex As Exception
                            oDomain.PstrSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                    ' A failed TLS upgrade is not fatal. The session is closed and reopened in
                    ' plain text, and the error text is kept in the server name reported for the
                    ' domain.
                    moSmtpCliSendDirect.Disconnect()
                    moSmtpCliSendDirect.Connect(strSmtpServer, 25)
                    oDomain.PstrSmtpServer = String.Format("{0} (TLS error: {1})", strSmtpServer, ex.Message)
                End Try
                oDomain.SetRcptToResult(String.Empty, True, False)
                oDomain.PfServerSupportsDSN = SmtpServerSupportsDSN(moSmtpCliSendDirect)
                fConnected = True
            Catch Ex As Exception
                fConnected = False
            End Try
            Return fConnected
        End Function

        ''' <summary>
        ''' Sends synchronously with the domain's recipients. Rejected recipients are recorded by
        ''' the RejectedRecipient handler while the send continues. Any exception sets fExit, so
        ''' SendToDomain stops trying further MX servers, and the error text only fills recipients
        ''' that have no reply yet. The connection is always closed afterwards, ignoring errors.
        ''' </summary>
        Private Function SendMessageAndDisconnect(ByVal oMsgSendparms As CMsgSendParms, ByVal oDomain As CDomain, ByRef strErrMsg As String, ByRef fExit As Boolean) As Boolean
            fExit = False 'first condition for smtp connection interruption
            Dim fCompleted As Boolean = False
            Try
                oMsgSendparms.M_InitSmtpCli4Msg(moSmtpCliSendDirect)
                moSmtpCliSendDirect.Send(oMsgSendparms.PMsg, oMsgSendparms.PMailFrom, oDomain.PstrEnvelopetoRcptTos)
                fCompleted = True
            Catch ex As Exception
                'fExit = True conditions : timeout, user cancelled, local client smtp object disposed or smtp connection lost
                If TypeOf ex Is SmtpException Then
                    Dim srbexExc As SmtpException = DirectCast(ex, SmtpException)
                    Select Case srbexExc.Status
                        Case SmtpExceptionStatus.Timeout
                            strErrMsg = "499 SMTP timeout error"
                        Case CType(14, SmtpExceptionStatus), CType(8, SmtpExceptionStatus)
                            'error when user has cancelled 
                            strErrMsg = "499 send operation has been cancelled by smtp client"
                        Case Else
                            ' A dropped connection is reported as 494. Without a parsed reply, the
                            ' last command and reply are appended to help trace where the dialogue
                            ' stopped. With a parsed reply, the server's own code and description
                            ' are used.
                            If moSmtpCliSendDirect.State = Rebex.Net.SmtpState.Disconnected Then
                                strErrMsg = "494 Connection was closed by the remote end"
                            ElseIf srbexExc.Response Is Nothing Then
                                strErrMsg = ConstructSmtpErr("498", srbexExc.Message & " / current smtp dialog: " & mstrCommandSent & " / " & mstrServerResponse, "Rbx")
                            Else
                                strErrMsg = ConstructSmtpErr(srbexExc.Response.Code.ToString.Trim, srbexExc.Response.Description, "Rbx")
                            End If
                    End Select
                Else
                    Dim strOrigExMsg As String = ex.Message
                    If ex.InnerException IsNot Nothing Then strOrigExMsg = strOrigExMsg & " / " & ex.InnerException.Message
                    ' Exceptions that do not come from the library get code 495, including the
                    ' inner exception's message when there is one.
                    strErrMsg = ConstructSmtpErr("495", strOrigExMsg, "Gen")
                End If
                oDomain.SetRcptToResult(strErrMsg, False, True)
                fExit = True
            End Try
            Try : moSmtpCliSendDirect.Disconnect() : Catch : End Try
            Return fCompleted
        End Function

#Region "smtp client events"

        Private Sub moSmtpCliSendDirect_CommandSent(ByVal sender As Object, ByVal e As Rebex.Net.SmtpCommandSentEventArgs) Handles moSmtpCliSendDirect.CommandSent
            ' Kept only so that a 498 error text can show the last command sent.
            mstrCommandSent = e.Command
        End Sub

        ''' <summary>
        ''' Ignore keeps the transaction going for the remaining recipients. The raw reply is stored
        ''' on the recipient of the current domain.
        ''' </summary>
        Private Sub moSmtpCliSendDirect_RejectedRecipient(ByVal sender As Object, ByVal e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtpCliSendDirect.RejectedRecipient
            ' The recipient is rejected.
            e.Ignore = True
            moDomain.SetRcptToResult(e.Recipient, e.Response.Raw, False)
        End Sub

        Private Sub moSmtpCliSendDirect_ResponseRead(ByVal sender As Object, ByVal e As Rebex.Net.SmtpResponseReadEventArgs) Handles moSmtpCliSendDirect.ResponseRead
            If String.IsNullOrEmpty(e.Response) Then Exit Sub
            'if last command return change the permanent error code to reason of connection/disconnection
            If (Not e.Response.StartsWith("250")) OrElse (Not mstrServerResponse.StartsWith("4") AndAlso Not mstrServerResponse.StartsWith("5")) Then
                mstrServerResponse = e.Response
            End If
        End Sub

        ''' <summary>
        ''' Any failure is swallowed so that a progress report can never abort the transfer it
        ''' describes.
        ''' </summary>
        Private Sub moSmtpCliSendDirect_TransferProgress(ByVal sender As Object, ByVal e As Rebex.Net.SmtpTransferProgressEventArgs) Handles moSmtpCliSendDirect.TransferProgress
            Try
                bGround.ReportProgress(0, New CProgress() With {.PenumOp = CProgress.Operation.Progress, .PlngData = e.BytesTransferred})
            Catch Ex As Exception
            End Try
        End Sub

#End Region

    End Class

#End Region

#End Region

#Region "envelope parsing and header tasks"

    ''' <summary>
    ''' Maps the RET parameter to the library's original-message method: HDRS to 2, FULL to 1, any
    ''' other value to 0. A missing RET leaves the 0 set by M_InitMsg. ENVID is copied into the
    ''' message, and an empty value is set when it is absent. Last, the sender is reduced to its
    ''' bracketed address, for example "&lt;&gt; RET=FULL" becomes "&lt;&gt;".
    ''' </summary>
    Private Sub ParseAndCleanEnvelopeFrom(ByVal strEnvelopeFrom As String, ByVal oMsgSendParms As CMsgSendParms)
        Dim strRet As String = EsmtpGetParmValue(strEnvelopeFrom, "RET")
        If Not String.IsNullOrEmpty(strRet) Then
            If String.Compare(strRet, "HDRS", True) = 0 Then
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = CType(2, Rebex.Net.DeliveryStatusNotificationOriginalMessageMethod)
            ElseIf String.Compare(strRet, "FULL", True) = 0 Then
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = CType(1, Rebex.Net.DeliveryStatusNotificationOriginalMessageMethod)
            Else
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = CType(0, Rebex.Net.DeliveryStatusNotificationOriginalMessageMethod)
            End If
        End If
        Try
            oMsgSendParms.PMsg.EnvelopeId = EsmtpGetParmValue(strEnvelopeFrom, "ENVID")
        Catch ex As Exception
        End Try
        oMsgSendParms.PMailFrom = EsmtpRemoveAnyParms(strEnvelopeFrom)
    End Sub

    ''' <summary>
    ''' ORs the NOTIFY conditions of this recipient into the shared ByRef value, so conditions build
    ''' up across all recipients into one message-wide setting: "success" adds 1, "failure" 2,
    ''' "delay" 4 and "all" 7. The caller's default applies only while nothing has been collected
    ''' and NEVER was not given. Example: if the first recipient has no NOTIFY, the value becomes
    ''' the default; a second recipient with "NOTIFY=SUCCESS" then ORs 1 onto it.
    ''' </summary>
    Private Function ParseAndCleanRcptTo(ByRef oSmtpCliDSN As Rebex.Net.DeliveryStatusNotificationConditions, ByVal strRcptToRaw As String, ByVal oSmtpCliDsnDefault As Rebex.Net.DeliveryStatusNotificationConditions) As CEnvelopeRcptTo
        Dim oRcptTo As New CEnvelopeRcptTo()
        Dim fNever As Boolean = False
        Dim strNotify As String = EsmtpGetParmValue(strRcptToRaw, "NOTIFY")
        If Not String.IsNullOrEmpty(strNotify) Then
            For Each strCondition As String In strNotify.Split(","c)
                If String.Compare(strCondition, "success", True) = 0 Then
                    oSmtpCliDSN = oSmtpCliDSN Or CType(1, Rebex.Net.DeliveryStatusNotificationConditions)
                ElseIf String.Compare(strCondition, "failure", True) = 0 Then
                    oSmtpCliDSN = oSmtpCliDSN Or CType(2, Rebex.Net.DeliveryStatusNotificationConditions)
                ElseIf String.Compare(strCondition, "delay", True) = 0 Then
                    oSmtpCliDSN = oSmtpCliDSN Or CType(4, Rebex.Net.DeliveryStatusNotificationConditions)
                ElseIf String.Compare(strCondition, "all", True) = 0 Then
                    oSmtpCliDSN = oSmtpCliDSN Or CType(7, Rebex.Net.DeliveryStatusNotificationConditions)
                ElseIf String.Compare(strCondition, "never", True) = 0 Then
                    fNever = True
                End If
            Next
        End If
        If Not fNever And oSmtpCliDSN = CType(0, Rebex.Net.DeliveryStatusNotificationConditions) Then
            oSmtpCliDSN = oSmtpCliDsnDefault
        End If
        oRcptTo.PstrAddrSmtp = EsmtpRemoveAnyParms(strRcptToRaw)
        Return oRcptTo
    End Function

    Private Sub ParseAndCleanRcptTos(ByVal strRcptTos As String(), ByVal oMsgSendParms As CMsgSendParms, ByVal enumSmtpCliDsnDefault As Rebex.Net.DeliveryStatusNotificationConditions)
        ' Reset to 0 so that the first recipient without NOTIFY picks up the caller's default.
        oMsgSendParms.PSmtpCliDSN = CType(0, Rebex.Net.DeliveryStatusNotificationConditions)
        Try
            For Each strRcptTo As String In strRcptTos
                Dim oRcptTo As CEnvelopeRcptTo
                oRcptTo = ParseAndCleanRcptTo(oMsgSendParms.PSmtpCliDSN, strRcptTo, enumSmtpCliDsnDefault)
                oMsgSendParms.PlistEnvelopeRcptTos.Add(oRcptTo)
            Next
        Catch ex As Exception
            ' Any parsing error is rethrown with the method name prepended, so the caller's
            ' message shows which step failed.
            Throw New Exception(String.Format("ParseAndCleanRcptTos: {0}", ex.Message))
        End Try
    End Sub

    Private Sub RebexCollection2StringArr(ByVal rebexAddrColl As MailAddressCollection, ByRef arrstrAddr As String(), ByRef arrfModified As Boolean())
        If rebexAddrColl.Count = 0 Then Exit Sub
        Array.Resize(arrstrAddr, rebexAddrColl.Count)
        Array.Resize(arrfModified, rebexAddrColl.Count)
        For lngI As Integer = 0 To rebexAddrColl.Count - 1
            arrstrAddr(lngI) = rebexAddrColl(lngI).Address
            arrfModified(lngI) = False
        Next
    End Sub

    Private Sub StringArr2RebexColl(ByVal arrstrAddr As String(), ByVal arrfModified As Boolean(), ByVal oMsg As MailMessage, ByVal fToCcBar As Boolean)
        For lngI As Integer = 0 To arrfModified.Length - 1
            If arrfModified(lngI) Then
                If fToCcBar Then
                    Dim strDisplayNameTo As String = oMsg.To(lngI).DisplayName
                    oMsg.To(lngI) = New MailAddress(arrstrAddr(lngI), strDisplayNameTo)
                Else
                    Dim strDisplayNameCc As String = oMsg.CC(lngI).DisplayName
                    oMsg.CC(lngI) = New MailAddress(arrstrAddr(lngI), strDisplayNameCc)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the make-unique tag from each address of a To or Cc collection, using the From
    ''' header address for the same-domain check. A rewritten address keeps its display name. Each
    ''' address has its own Try, so one bad address does not stop the rest.
    ''' </summary>
    Private Sub MakeUniqueTagRemoveInRebexAddrColl(ByVal addrColl As MailAddressCollection, ByVal strAddrForDomain As String)
        If addrColl Is Nothing OrElse addrColl.Count = 0 Then Exit Sub
        For lngI As Integer = 0 To addrColl.Count - 1
            Try
                Dim strAddrOrig As String = addrColl(lngI).Address
                Dim strAddr As String = strAddrOrig
                If CheckAndRemoveMakeUniqueTag(PstrMakeUniqueTag, PfMakeUniqueTagCheckInSenderDomainOnly, strAddr, strAddrForDomain) Then
                    addrColl(lngI) = New MailAddress(strAddr, addrColl(lngI).DisplayName)
                    RaiseEvent EDebugMsg(String.Format("Replaced in To/Cc: header: {0} -> {1}", strAddrOrig, strAddr), False, False)
                End If
            Catch ex As Exception
                RaiseEvent EDebugMsg(String.Format("Error removing Make-unique tag in To/Cc: header: address {0}, error: {1}", addrColl(lngI).Address, ex.Message), False, False)
            End Try
        Next
    End Sub

    Private Function ReplaceInMailAddr(ByVal oAddr As MailAddress, ByVal strReplace As String, ByVal strNewVal As String, ByRef fReplaced As Boolean) As MailAddress
        Try
            fReplaced = oAddr.Address.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0 Or oAddr.DisplayName.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0
            Return New MailAddress(Replace(oAddr.Address, strReplace, strNewVal, 1, -1, CompareMethod.Text), Replace(oAddr.DisplayName, strReplace, strNewVal, 1, -1, CompareMethod.Text))
        Catch ex As Exception
            Return oAddr
        End Try
    End Function

    Private Function ReplaceInMailHdr(ByVal oMsg As MailMessage, ByVal strHdrName As String, ByVal strReplace As String, ByVal strNewVal As String) As Boolean
        Try
            Dim oHeader As MimeHeader = oMsg.Headers(strHdrName)
            If oHeader IsNot Nothing AndAlso oHeader.Raw.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Dim strRaw As String = oHeader.Raw
                strRaw = Replace(strRaw, strReplace, strNewVal, 1, -1, CompareMethod.Text)
                oMsg.Headers.Remove(oHeader)
                oMsg.Headers.Add(New MimeHeader(strHdrName, strRaw))
                RaiseEvent EDebugMsg(String.Format("Replaced in {0}: header: {1} -> {2}", strHdrName, strReplace, strNewVal), False, False)
                Return True
            End If
            Return False
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", strHdrName & ": header / return", ex.Message), True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing unless the make-unique tag is set or From display-name rewriting is on. The
    ''' envelope sender is only offered to the handler when the tag is set. Order matters: the
    ''' handler's From rewrite is applied before the Sender, Reply-To, To and Cc addresses are
    ''' checked against the From address's domain. Errors in each step are reported through
    ''' EDebugMsg instead of being thrown.
    ''' </summary>
    Private Sub MessageHeaderTasks(ByVal oMsg As MailMessage)
        If Not PfCheckMakeUniqueTag And Not PfRewriteFromDisplayname Then Exit Sub

        Dim strEnvelopeFrom As String = String.Empty
        Dim fEnvelopeFromModified As Boolean = False
        Try
            If PfCheckMakeUniqueTag Then strEnvelopeFrom = moMsgSendParms.PMailFrom
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "envelope MAIL FROM", ex.Message), True, True)
        End Try

        Dim strFromHeaderAddr As String = String.Empty
        Dim strFromHeaderDisplayName As String = String.Empty
        Dim fFromHeaderModified As Boolean = False
        Try
            If oMsg.From.Count > 0 Then
                strFromHeaderAddr = oMsg.From(0).Address
                strFromHeaderDisplayName = oMsg.From(0).DisplayName
            End If
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "From: header", ex.Message), True, True)
        End Try

        Dim strReplaceInHdrs As String = String.Empty
        Dim strNewValInHdrs As String = String.Empty
        Try
            RaiseEvent ERewriteMailHeaders(strEnvelopeFrom, fEnvelopeFromModified, strFromHeaderAddr, strFromHeaderDisplayName, fFromHeaderModified, strReplaceInHdrs, strNewValInHdrs)
            Try
                If fEnvelopeFromModified Then moMsgSendParms.PMailFrom = strEnvelopeFrom
            Catch ex As Exception
                RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "envelope MAIL FROM / return", ex.Message), True, True)
            End Try
            Try
                ' Only the first From address is replaced, and only when the handler set the flag.
                ' A message with no From address makes the assignment throw, which is reported as
                ' a debug message.
                If fFromHeaderModified Then oMsg.From(0) = New MailAddress(strFromHeaderAddr, strFromHeaderDisplayName)
            Catch ex As Exception
                RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "From: header / return", ex.Message), True, True)
            End Try

            If PfCheckMakeUniqueTag Then
                Try
                    If oMsg.Sender IsNot Nothing Then
                        Dim strSenderAddr As String = oMsg.Sender.Address
                        Dim strSenderAddrOrig As String = strSenderAddr
                        If CheckAndRemoveMakeUniqueTag(PstrMakeUniqueTag, PfMakeUniqueTagCheckInSenderDomainOnly, strSenderAddr, strFromHeaderAddr) Then
                            oMsg.Sender = New MailAddress(strSenderAddr, oMsg.Sender.DisplayName)
                            RaiseEvent EDebugMsg(String.Format("Replaced in Sender: header: {0} -> {1}", strSenderAddrOrig, strSenderAddr), False, False)
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "Sender header", ex.Message), True, True)
                End Try
                Try
                    ' Only the first Reply-To address is checked for the tag.
                    If oMsg.ReplyTo IsNot Nothing AndAlso oMsg.ReplyTo.Count > 0 AndAlso oMsg.ReplyTo(0) IsNot Nothing Then
                        Dim strReplyToAddr As String = oMsg.ReplyTo(0).Address
                        Dim strReplyToAddrOrig As String = strReplyToAddr
                        If CheckAndRemoveMakeUniqueTag(PstrMakeUniqueTag, PfMakeUniqueTagCheckInSenderDomainOnly, strReplyToAddr, strFromHeaderAddr) Then
                            oMsg.ReplyTo(0) = New MailAddress(strReplyToAddr, oMsg.ReplyTo(0).DisplayName)
                            RaiseEvent EDebugMsg(String.Format("Replaced in Reply-To: header: {0} -> {1}", strReplyToAddrOrig, strReplyToAddr), False, False)
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "Reply-To: header", ex.Message), True, True)
                End Try
                MakeUniqueTagRemoveInRebexAddrColl(oMsg.To, strFromHeaderAddr)
                MakeUniqueTagRemoveInRebexAddrColl(oMsg.CC, strFromHeaderAddr)
            End If

            ' The handler's replacement text is applied to these three headers only, not to the
            ' address headers handled above.
            If Not String.IsNullOrEmpty(strReplaceInHdrs) Then
                ReplaceInMailHdr(oMsg, "Return-Path", strReplaceInHdrs, strNewValInHdrs)
                ReplaceInMailHdr(oMsg, "Return-Receipt-To", strReplaceInHdrs, strNewValInHdrs)
                ReplaceInMailHdr(oMsg, "Disposition-Notification-To", strReplaceInHdrs, strNewValInHdrs)
            End If
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "ERewriteMailHeaders event", ex.Message), True, True)
        End Try
    End Sub

#End Region

#Region "Send mail"

    ''' <summary>
    ''' Requires a successful M_Connect, since it reuses the connected client and its CMsgSendParms.
    ''' It loads the message, parses the envelope, applies per-message settings and header tasks,
    ''' then starts an asynchronous send. True only means the send started; the outcome comes from
    ''' ESendMsgDone. enumDSN goes in as the default NOTIFY conditions and comes back as the
    ''' conditions actually used.
    ''' </summary>
    Public Function M_Send(ByVal strMsgFile As String, ByVal strEnvelopeFrom As String, <MarshalAs(UnmanagedType.SafeArray)> ByRef arrEnvelopeTo As String(), ByVal intSendTimeout_secs As Integer, ByRef enumDSN As Short, ByRef strErrMsg As String) As Boolean
        ' The send timeout is never below 300 seconds. For example, 120 gives 300000 ms and 600
        ' gives 600000 ms. RebexSendMsgDone sets it back to the connect-time timeout.
        If intSendTimeout_secs >= 300 Then
            moSmtpCli.Timeout = intSendTimeout_secs * 1000
        Else
            moSmtpCli.Timeout = 300000 'switched to 5 min because it was too restrictive 
        End If

        mfAbortInProgress = False
        Try
            moMsgSendParms.M_InitMsg(strMsgFile)
        Catch ex As Exception
            strErrMsg = String.Format("Error reading file: {0}, error: {1}", strMsgFile, ex.Message)
            Return False
        End Try
        Try
            ParseAndCleanEnvelopeFrom(strEnvelopeFrom, moMsgSendParms)
        Catch ex As Exception
            strErrMsg = String.Format("EnvelopeFrom, Prep. error ({0})", ex.Message)
            Return False
        End Try
        Try
            ParseAndCleanRcptTos(arrEnvelopeTo, moMsgSendParms, CType(enumDSN, Rebex.Net.DeliveryStatusNotificationConditions))
            enumDSN = moMsgSendParms.PSmtpCliDSN
        Catch ex As Exception
            strErrMsg = String.Format("ParseAndCleanRcptTos error ({0})", ex.Message)
            Return False
        End Try
        ' Chunking is decided per message. The value must be copied before M_InitSmtpCli4Msg reads
        ' it.
        moMsgSendParms.PfEnableChunking = PfEnableChunking
        moMsgSendParms.M_InitSmtpCli4Msg(moSmtpCli)
        Try
            MessageHeaderTasks(moMsgSendParms.PMsg)
        Catch ex As Exception
            strErrMsg = String.Format("MessageHeaderTasks error ({0})", ex.Message)
            Return False
        End Try
        Try
            ' The recipients go as the bracketed comma-separated string built from the parsed
            ' list. No async state is passed, because the callback reads moMsgSendParms directly.
            Rebex.Legacy.SmtpExtensions.BeginSend(moSmtpCli, moMsgSendParms.PMsg, moMsgSendParms.PMailFrom, moMsgSendParms.PstrEnvelopeRctpTos, AddressOf RebexSendMsgDone, Nothing)
            Return True
        Catch ex As Exception
            ' A synchronous failure means the callback will not run. The error is stored as a 499
            ' reply and written to every recipient before returning False.
            strErrMsg = SmtpExceptionErrMsg(ex, "Send/sync", mstrServerResponse, False)
            mstrServerResponse = "499 " & strErrMsg
            moMsgSendParms.SetRcptToResult(String.Format("499 {0}", strErrMsg), False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SendDone Rbx call back. 
    ''' </summary>
    ''' <param name="IAresult">returns asynchronous result (to be tested) : connection lost interruption ?
    ''' Possible smtp error code and reply</param>
    ''' <remarks>
    ''' Note: for the Chilkat ocx, results are be provided by custom events,
    '''       for the Rebex class, results are provided by the RCPT TO response event in this class
    ''' TLS negociation engine: in precedure asyncSend of smtpclient, smtp class, rebex code
    ''' Theoretically "End send" genAppErrMsg should be split out in case of End send 4xx/5xx code,
    ''' with original answer returned in this case
    ''' </remarks>
    Private Sub RebexSendMsgDone(ByVal IAresult As System.IAsyncResult)
        ' Restores the connect-time timeout first, whatever the outcome. State 6, the state
        ' M_Connect also treats as needing a new client, is reported as cancellation with 498 on
        ' every recipient without calling EndSend. Success means at least one recipient was not
        ' rejected.
        moSmtpCli.Timeout = Me.moMsgSendParms.PintTimeoutNormal_secs * 1000
        Try
            If moSmtpCli.State = CType(6, Rebex.Net.SmtpState) Then
                moMsgSendParms.SetRcptToResult(String.Format("{0} {1}", 498, "smtp connection timeout (smtp object disposed)"), False)
                RaiseEvent ESendMsgDone(False, "Rbx/End send: send operation cancelled by smtp client (smtp object disposed)")
            Else
                Rebex.Legacy.SmtpExtensions.EndSend(moSmtpCli, IAresult)
                If mfAbortInProgress Then
                    Dim strErrMsg As String = String.Empty
                    M_Disconnect(strErrMsg)
                ElseIf moMsgSendParms.PHasValidRecipients Then
                    RaiseEvent ESendMsgDone(True, String.Empty)
                Else
                    RaiseEvent ESendMsgDone(False, "Rbx/End send: No valid Recipients")
                End If
            End If
        Catch ex As Exception
            If mfAbortInProgress Then
                Dim strErrMsg2 As String = String.Empty
                M_Disconnect(strErrMsg2)
            Else
                Dim fTimeout As Boolean = False
                Dim genAppErrMsg As String = SmtpExceptionErrMsg(ex, "End send", mstrServerResponse, fTimeout)

                ' Chooses the code written to every recipient. A timeout gives 498, a dropped
                ' connection gives 494, and otherwise the code of the last reply is used. A code
                ' outside 400 to 599 becomes 497. Example: last reply "552 message too big" gives
                ' "552 <error>", while a last reply of "250 OK" parses as 250 and becomes 497.
                If fTimeout Then
                    mstrServerResponse = "498 smtp connection timeout"
                ElseIf moSmtpCli.State = Rebex.Net.SmtpState.Disconnected Then
                    mstrServerResponse = String.Format("494 {0}", genAppErrMsg)
                End If

                Dim intRespCode As Integer = GetServerResponseCode()
                ' if code is not a rfc3463 status code between 400 and 599, use generic one
                If intRespCode < 400 Or intRespCode > 599 Then intRespCode = 497

                ' Uses the overload that writes all recipients, so earlier per-recipient
                ' rejections are replaced by this session error.
                moMsgSendParms.SetRcptToResult(String.Format("{0} {1}", intRespCode, genAppErrMsg), False)
                RaiseEvent ESendMsgDone(False, genAppErrMsg)
            End If
        End Try
    End Sub

    Private Sub moSmtpCli_RejectedRecipient(ByVal sender As Object, ByVal e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtpCli.RejectedRecipient
        ' Ignore lets the library continue with the remaining recipients. The rejection is
        ' recorded so that ParrRctpToResults and PHasValidRecips reflect it.
        e.Ignore = True
        moMsgSendParms.SetRcptToResult(e.Recipient, e.Response.Raw, False)
    End Sub

#End Region

#Region "Send direct functions"

    ''' <summary>
    ''' Needs no prior M_Connect. It builds a new CSendToDomains and a new CMsgSendParms, prepares
    ''' the message and envelope exactly like M_Send, groups the recipients by domain and starts the
    ''' background run. True means the run started; per-domain results arrive through
    ''' ESendDirectDomainDone and the overall result through ESendMsgDone. The timeout given here is
    ''' used as is, without the 300 second floor M_Send applies.
    ''' </summary>
    Public Function M_SendDirect(ByVal strHeloDomain As String, ByVal strMsgFile As String, ByVal strEnvelopeFrom As String, <MarshalAs(UnmanagedType.SafeArray)> ByRef arrEnvelopeTo As String(), ByVal enuSSLOption As SSLOption, ByVal intSendTimeout_secs As Integer, ByRef enumDSN As Short, ByRef strErrMsg As String) As Boolean
        mfInSendDirectMode = True
        ' Assigning the WithEvents field wires this class's Handles moSendToDomains handlers to
        ' the new instance.
        moSendToDomains = New CSendToDomains
        moMsgSendParms = New CMsgSendParms()
        mfAbortInProgress = False
        moMsgSendParms.PintTimeoutNormal_secs = intSendTimeout_secs
        moMsgSendParms.PenuSSLOption = enuSSLOption
        moMsgSendParms.PstrHeloDomain = strHeloDomain
        moMsgSendParms.PfEnableChunking = PfEnableChunking

        ' Send direct passes no event-writer target to M_InitSmtpCli, so ToEvent is turned off.
        ' The change is written to the public PTraceOption and persists for later calls.
        If PTraceOption = TraceOption.ToEvent Then
            RaiseEvent EDebugMsg("Send direct, Trace to Event: unsupported option. Option set to: Trace None", True, True)
            PTraceOption = TraceOption.None
        End If
        moMsgSendParms.PenumTraceOption = PTraceOption
        moMsgSendParms.PstrTraceFile = PTraceFile
        Try
            moMsgSendParms.M_InitMsg(strMsgFile)
        Catch ex As Exception
            strErrMsg = String.Format("Error reading file: {0}, error: {1}", strMsgFile, ex.Message)
            Return False
        End Try
        Try
            ParseAndCleanEnvelopeFrom(strEnvelopeFrom, moMsgSendParms)
        Catch ex As Exception
            strErrMsg = String.Format("EnvelopeFrom, Prep. error ({0})", ex.Message)
            Return False
        End Try
        Try
            ParseAndCleanRcptTos(arrEnvelopeTo, moMsgSendParms, CType(enumDSN, Rebex.Net.DeliveryStatusNotificationConditions))
            enumDSN = moMsgSendParms.PSmtpCliDSN
        Catch ex As Exception
            strErrMsg = String.Format("ParseAndCleanRcptTos error ({0})", ex.Message)
            Return False
        End Try
        Try
            MessageHeaderTasks(moMsgSendParms.PMsg)
        Catch ex As Exception
            strErrMsg = String.Format("MessageHeaderTasks error ({0})", ex.Message)
            Return False
        End Try

        ' The groups hold the same recipient objects as moMsgSendParms. Marking them pending here
        ' is therefore also visible through PHasInvalidRecips and ParrRctpToResults until each
        ' domain reports.
        Dim oDomainList As CDomainList = New CDomainList(moMsgSendParms.PlistEnvelopeRcptTos)
        oDomainList.M_SetAllResultsToPending()

        If moSendToDomains.M_SendToDomains(moMsgSendParms, oDomainList) Then
            Return True
        Else
            strErrMsg = "Background worker process busy"
            Return False
        End If
    End Function

    Private Sub moSendToDomains_EProgress(ByVal lngBytesSent As Integer) Handles moSendToDomains.EProgress
        ' Each relay handler swallows exceptions from the host's event handler, so a host error
        ' cannot propagate back into the background sender's events.
        Try : RaiseEvent EProgress(lngBytesSent) : Catch : End Try
    End Sub

    Private Sub moSendToDomains_ESendDirDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean) Handles moSendToDomains.ESendDirDebugMsg
        ' fAlways is passed for both debug flags, so a message flagged as always shown also sets
        ' the error flag.
        Try : RaiseEvent EDebugMsg(strDebugText, fAlways, fAlways) : Catch : End Try
    End Sub

    Private Sub moSendToDomain_ESendDirDomainDone(ByVal strDomain As String, ByVal strSmtpServer4Domain As String, ByRef fSupportsDSN As Boolean, ByVal fSuccess As Boolean) Handles moSendToDomains.ESendDirDomainDone
        Try
            ' Stored before the event is raised, so a handler reading PESMTP_DSN sees the DSN
            ' support of the domain just reported.
            mfSendDirectsupportsDSN = fSupportsDSN
            RaiseEvent ESendDirectDomainDone(strDomain, strSmtpServer4Domain, fSuccess)
        Catch
        End Try
    End Sub

    Private Sub moSendToDomain_ESendDirDone(ByVal fOK As Boolean, ByVal strErrMsg As String) Handles moSendToDomains.ESendDirDone
        ' The send direct result is delivered through the same ESendMsgDone event that normal
        ' sends use.
        Try : RaiseEvent ESendMsgDone(fOK, strErrMsg) : Catch : End Try
    End Sub

#End Region

#Region "other events"

    ''' <summary>
    ''' Forwards trace lines from the event log writer, which exists only when M_Connect ran with
    ''' TraceOption.ToEvent.
    ''' </summary>
    Private Sub moLogWriterEvent_ETrace(ByVal strData As String) Handles moLogWriterEvent.ETrace
        RaiseEvent ETrace(strData)
    End Sub

#End Region

#Region "enums"

    ''' <summary>
    ''' The code converts between this enum and the library's authentication enum by numeric value,
    ''' in M_Connect, GetAuthenticationMethod and P_AuthMethodUsed. The values from Auto upward must
    ''' therefore match the library members of the same names. The negative values have no library
    ''' counterpart and serve as the Unknown and None markers.
    ''' </summary>
    Public Enum LannetraSmtpAuthentication
        Unknown = -2
        None = -1
        Auto = 0
        Plain = 1
        DigestMD5 = 2
        CramMD5 = 3
        Login = 4
        Ntlm = 7
        GssApi = 9
    End Enum

    ''' <summary>
    ''' The alias names map onto the three behaviours in M_InitSmtpCli: no writer, the event writer,
    ''' or one of the two file writers.
    ''' </summary>
    Public Enum TraceOption
        None = 0
        ToEvent = 1
        ToFileHexencode = 2
        ToFileCleartext = 3
        TraceAppend = ToFileCleartext
        TraceFile = ToFileCleartext
        TraceNo = None
        Off = None
    End Enum

    ''' <summary>
    ''' P_SmtpState only ever returns ESMTP_Disconnected, ESMTP_Connected or ESMTP_DataTransfert.
    ''' The other values are not produced by this class.
    ''' </summary>
    Public Enum enumSmtpState
        ESMTP_Disconnected = 0
        ESMTP_Login = 1
        ESMTP_Login_CramMd5 = 2
        ESMTP_Connected = 3
        ESMTP_StartMessage = 4
        ESMTP_MailFromOK = 5
        ESMTP_RcptToOK = 6
        ESMTP_DataTransfert = 7
        ESMTP_TransfertComplete = 8
        ESMTP_ErrorDisconnect = 9
        ESMTP_Rset_ErrMailFrom = 10
        ESMTP_Rset_ErrNoValidRecips = 11
        ESMTP_UnexpectedDisconnection = 12
    End Enum

#End Region

End Class
