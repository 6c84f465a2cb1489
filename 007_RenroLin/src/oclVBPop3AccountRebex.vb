#Region "Imports"
Imports System.Text
Imports Rebex
Imports Rebex.Net
Imports Rebex.Mail
Imports Rebex.Mime
Imports Rebex.Mime.Headers
Imports Rebex.Security.Certificates
#End Region    ' Imports

<ComClass(oclVBPop3AccountRebex.ClassId, oclVBPop3AccountRebex.InterfaceId, oclVBPop3AccountRebex.EventsId)> _
Public Class oclVBPop3AccountRebex

#Region "Declarations"

    Public Sub New()
        MyBase.New()
        moPop3 = New Pop3
        moPop3.Settings.IgnoreInvalidEndings = True
        moPop3.Settings.IgnoreUnparsableHeaders = True
        moPop3.Settings.IgnoreUnparsableSignatures = True
        Me.PSslAllowAllSuites = False
    End Sub

    ' Public GUIDs
    Public Const ClassId As String = "917eadee-2af9-4d32-b5d3-702718973f25" ' this class
    Public Const InterfaceId As String = "2c0b5bc3-187d-4bca-88db-3b266b52d4e4" ' default interface
    Public Const EventsId As String = "a8146b7e-231d-4081-ba07-b6d169d276e8" ' events dispatch interface

    ''' <summary>
    ''' Raised when the POP3 connect is done.
    ''' fConnected is True when the connection was successful.
    ''' </summary>
    ''' <param name="fConnected">Indicates success</param>
    ''' <param name="strErrMsg">Error message if not success</param>
    Public Event EPop3ConnectDone(ByVal fConnected As Boolean, ByVal strErrMsg As String)
    ''' <summary>
    ''' Raised when the POP3 deletion of a message is terminated.
    ''' </summary>
    ''' <param name="fOK">True if everything was OK; False otherwise</param>
    ''' <param name="strServerResp">Server response</param>
    ''' <param name="fTimeout">Indicates that the timeout was reached</param>
    Public Event EDeleteMsgDone(ByVal fOK As Boolean, ByVal strServerResp As String, ByVal fTimeout As Boolean)
    ''' <summary>
    ''' Raised when the message headers have been retrieved.
    ''' </summary>
    ''' <param name="fOK"></param>
    ''' <param name="strErrMsg"></param>
    ''' <param name="fTimeOut"></param>
    Public Event EGetMsgHeadersDone(ByVal fOK As Boolean, ByVal strErrMsg As String, ByVal fTimeOut As Boolean)
    ''' <summary>
    ''' Raised when the message has been retrieved and stored into the private member.
    ''' </summary>
    ''' <param name="fOK"></param>
    ''' <param name="strErrMsg"></param>
    ''' <param name="fTimeOut"></param>
    Public Event EGetMsgDone(ByVal fOK As Boolean, ByVal strErrMsg As String, ByVal fTimeOut As Boolean)
    ''' <summary>
    ''' Raised at regular intervals on transfer progress.
    ''' </summary>
    ''' <param name="lngBytesTransferred">Total bytes</param>
    ''' <param name="lngSinceLast">Bytes since last call</param>
    Public Event EPop3Progress(ByVal lngBytesTransferred As Integer, ByVal lngSinceLast As Integer)
    ''' <summary>
    ''' Raised when a response is received.
    ''' </summary>
    ''' <param name="strData">The response</param>
    Public Event EPop3DataReceived(ByVal strData As String)
    ''' <summary>
    ''' Raised when a command is sent.
    ''' </summary>
    ''' <param name="strData">The command</param>
    Public Event EPop3DataSent(ByVal strData As String)
    ''' <summary>
    ''' Raised to trace the exchanged data
    ''' </summary>
    ''' <param name="strData">The data</param>
    Public Event ETrace(ByVal strData As String)
    ''' <summary>
    ''' Raised when a reset is done
    ''' </summary>
    Public Event EPop3ResetDone()
    ''' <summary>
    ''' Raised when an unexpected error occured
    ''' </summary>
    ''' <param name="enumState">The state of the POP3 thread</param>
    ''' <param name="strErrMsg">The error message</param>
    Public Event EUnexpectedError(ByVal enumState As Pop3State, ByVal strErrMsg As String)
    ''' <summary>
    ''' Raised when the disconnection is done.
    ''' </summary>
    ''' <param name="fOK">True if OK; False otherwise</param>
    ''' <param name="strServerResp">The server's response</param>
    Public Event EPop3DisconnectDone(ByVal fOK As Boolean, ByVal strServerResp As String)
    ''' <summary>
    ''' Raised when the POP3 connection was severed between commands
    ''' </summary>
    ''' <param name="oldState">The state of the POP3 thread</param>
    Public Event EPop3Disconnected(ByVal oldState As Pop3State)
    ''' <summary>
    ''' Raised when an SMTP message has been sent
    ''' </summary>
    ''' <param name="fOK">True if OK</param>
    ''' <param name="intNb">The message number</param>
    ''' <param name="strServerResponse">The server response</param>
    Public Event ESendMsgDone(ByVal fOK As Boolean, ByVal intNb As Integer, ByVal strServerResponse As String)
    ''' <summary>
    ''' Raised when all the SMTP messages have been sent
    ''' </summary>
    ''' <param name="fOK">True if everything was OK; False otherwise</param>
    ''' <param name="intTotalSent">Total successfully sent messages</param>
    ''' <param name="strErrMsg">Error message</param>
    Public Event ESendMsgsDone(ByVal fOK As Boolean, ByVal intTotalSent As Integer, ByVal strErrMsg As String)
    ''' <summary>
    ''' Raised when an unparsable MIME-header is encountered.
    ''' </summary>
    ''' <param name="fHdr">True for the resulting header</param>
    ''' <param name="strName">Name of the header</param>
    ''' <param name="strRaw">Raw values of the header</param>
    ''' <param name="strError">Error message</param>
    ''' <param name="strStatus">Status</param>
    Public Event EMsgUnparsebleHeader(ByVal fHdr As Boolean, ByVal strName As String, ByVal strRaw As String, ByVal strError As String, ByVal strStatus As String)
    ''' <summary>
    ''' Raised when the SMTP server returned a 5xx message to a RCPT TO
    ''' </summary>
    ''' <param name="strRecip">Name of the recipient</param>
    ''' <param name="strResp">Server response</param>
    Public Event ESmtpRejectedRecipient(ByVal strRecip As String, ByVal strResp As String)
    ''' <summary>
    ''' Raised when the SMTP server returned a 5xx message to a MAIL FROM
    ''' </summary>
    ''' <param name="strRecip">Name of the sender</param>
    ''' <param name="strResp">Server response</param>
    ''' <param name="fTryWithEmpty">True if the user decided to try anyway, using an empty field for the MAIL FROM command.</param>
    Public Event ESMTPRejectedMailFrom(ByVal strRecip As String, ByVal strResp As String, ByRef fTryWithEmpty As Boolean)
    ''' <summary>
    ''' Raised when the SMTP server returns a response
    ''' </summary>
    ''' <param name="strData">The data</param>
    Public Event ESmtpDataReceived(ByVal strData As String)
    ''' <summary>
    ''' Raised when an SMTP command has been sent
    ''' </summary>
    ''' <param name="strData">The data</param>
    Public Event ESmtpCommandSent(ByVal strData As String)
    ''' <summary>
    ''' Raised for progress information during a transfer
    ''' </summary>
    ''' <param name="lngBytesTransferred">Total bytes</param>
    ''' <param name="lngSinceLast">Bytes since the last time</param>
    Public Event ESmtpProgress(ByVal lngBytesTransferred As Integer, ByVal lngSinceLast As Integer)


    Private WithEvents moPop3 As Pop3
    Private WithEvents moSmtp As Smtp

    Private WithEvents moMailMsg As MailMessage
    Private WithEvents momailMsgHeaders As MailMessage
    Private moMsgList As Pop3MessageCollection
    Private moPop3ServerParms As New CPmgPop3ServerParms

    Private mstrBuf As String = String.Empty
    Private mstrResponse As String = String.Empty
    Private mstrUser As String
    Private mstrPwd As String
    Private mstrHost As String

    Private mstrSaveMsgToFile As String = String.Empty

    Private mintMessageCount As Integer = 0

    Private mfPop3ConnectionInProgress As Boolean = False
    Private mfPop3DisconnectInProgress As Boolean = False

    Private mstrMsgHeaderText As String = String.Empty

    ''' <summary>When an error occurs by sending a message, 
    ''' assume that the error comes 
    ''' from the MAIL FROM command.</summary>
    Private mstrLastSmtpCommand As String = String.Empty
    Private mfTryUIDL As Boolean = True

    Private mstrPop3TraceFile As String = String.Empty
    Private mstrSmtpTraceFile As String = String.Empty

    ''' <summary>Specifies if the trace events are raised.</summary>
    Private menumPop3Traceoption As TraceOption = TraceOption.None
    Private menumSmtpTraceoption As TraceOption = TraceOption.None

    Private mfAllowOtherEvents As Boolean = True

    Private WithEvents moLogWriterEvent As oclVBLannetraLogwriterEvent

    ''' <summary>List of messages that are awaiting to be sent.</summary>
    Private mcollMsgs As List(Of CMsg2Send)

    Private mfSslAllowAllSuites As Boolean
    Private mfSslAllowAllVersions As Boolean

    Private mstrPop3SSLConnectionInfo As String = String.Empty
    Private mstrSmtpSSLConnectionInfo As String = String.Empty

#End Region    ' Declarations

#Region "Enumerations"
    Public Enum MailAddressField
        Address = 0
        Displayname = 1
        Host = 2
        User = 3
        Complete = 4
        Email = Address
        mafAddress = Address
        ofFullMailAddress = Address
        mafComment = Displayname
        ofNameOnly = Displayname
        ofMailboxName = User
    End Enum
    Public Enum MailAttachmenField
        Displayname = 0
        Filename = 1
        MediaType = 2
        ContentType = 3
        ContentSubType = 4
        maletFilename = ContentType
        maletSMIMEType = ContentType
        malOriginalName = Filename
    End Enum

    Public Enum Pop3State
        Disconnected = 0
        Connecting = 1
        Ready = 2
        Sending = 3
        Reading = 4
        Downloading = 5
        No_ErrorRetry = 6
        Idle = Disconnected
        RetrievingMessageQuick = Downloading
    End Enum
    Public Enum TraceOption
        None
        ToEvent
        ToFileHexencode
        ToFileCleartext
        fOff = None
        fFileAndEvents = ToFileCleartext
        SmtpCommands_TotalMsgSize = ToFileCleartext
    End Enum

#End Region    ' Enumerations

#Region "Properties"

    Public Property PPop3TraceOption() As TraceOption
        Get
            Return menumPop3Traceoption
        End Get
        Set(ByVal value As TraceOption)
            menumPop3Traceoption = value
        End Set
    End Property
    Public Property PSmtpTraceOption() As TraceOption
        Get
            Return menumSmtpTraceoption
        End Get
        Set(ByVal value As TraceOption)
            menumSmtpTraceoption = value
        End Set
    End Property
    Public Property PSmtpTraceFile() As String
        Get
            Return mstrSmtpTraceFile
        End Get
        Set(ByVal value As String)
            mstrSmtpTraceFile = value
        End Set
    End Property
    Public Property PPop3TraceFile() As String
        Get
            Return mstrPop3TraceFile
        End Get
        Set(ByVal value As String)
            mstrPop3TraceFile = value
        End Set
    End Property
    Public Property PPop3User() As String
        Get
            Return mstrUser
        End Get
        Set(ByVal value As String)
            mstrUser = value
        End Set
    End Property
    Public Property PPop3Pwd() As String
        Get
            Return mstrPwd
        End Get
        Set(ByVal value As String)
            mstrPwd = value
        End Set
    End Property
    Public Property PPop3Host() As String
        Get
            Return mstrHost
        End Get
        Set(ByVal value As String)
            mstrHost = value
        End Set
    End Property
    Public Property PPop3TimeoutSecs() As Integer
        Get
            If Not moPop3 Is Nothing Then
                Return Me.moPop3.Timeout \ 1000
            End If
            Return 60
        End Get
        Set(ByVal value As Integer)
            If moPop3 Is Nothing Then Exit Property
            Try
                Me.moPop3.Timeout = value * 1000
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public ReadOnly Property PSupportsUIDL() As Boolean
        Get
            If Me.mfTryUIDL AndAlso Not Me.moMsgList Is Nothing AndAlso _
                Me.moMsgList.Count > 0 Then
                Return Me.PPop3MsgGuid(1).Length > 0
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property PPop3ServerResponse() As String
        Get
            Return Me.mstrResponse
        End Get
    End Property
    Public ReadOnly Property PPop3MsgCount() As Integer
        Get
            Return Me.mintMessageCount
        End Get
    End Property

    Public ReadOnly Property PPop3State() As Pop3State
        Get
            Try
                If moPop3.GetConnectionState().Connection Then
                    Select Case moPop3.State
                        Case Rebex.Net.Pop3State.Connecting
                            Return Pop3State.Connecting
                        Case Rebex.Net.Pop3State.Disconnected, Rebex.Net.Pop3State.Disposed
                            Return Pop3State.Disconnected
                        Case Rebex.Net.Pop3State.Reading
                            Return Pop3State.Reading
                        Case Rebex.Net.Pop3State.Downloading
                            Return Pop3State.Downloading
                        Case Rebex.Net.Pop3State.Ready
                            Return Pop3State.Ready
                        Case Rebex.Net.Pop3State.Sending
                            Return Pop3State.Sending
                    End Select
                Else
                    ' No connection
                    Return Pop3State.Disconnected
                End If
            Catch ex As Exception
                Return Pop3State.Disconnected
            End Try
        End Get
    End Property
    Public Property PSslAllowAllSuites() As Boolean
        Get
            Return mfSslAllowAllSuites
        End Get
        Set(ByVal value As Boolean)
            mfSslAllowAllSuites = value
        End Set
    End Property

    Public Property PSslAllowAllVersions() As Boolean
        Get
            Return mfSslAllowAllVersions
        End Get
        Set(ByVal value As Boolean)
            mfSslAllowAllVersions = value
        End Set
    End Property

    Public ReadOnly Property PPop3SSLConnectionInfo() As String
        Get
            Return Me.mstrPop3SSLConnectionInfo
        End Get
    End Property
    Public ReadOnly Property PSmtpSSLConnectionInfo() As String
        Get
            Return Me.mstrSmtpSSLConnectionInfo
        End Get
    End Property

    Public ReadOnly Property PSmtpVersion() As String
        Get
            Return Rebex.Net.Smtp.Version.ToString
        End Get
    End Property
    Public ReadOnly Property PPop3Version() As String
        Get
            Return Pop3.Version.ToString
        End Get
    End Property
    Public ReadOnly Property PDllVersion() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString
        End Get
    End Property

#End Region    ' Properties

#Region "Properties2"
    Public ReadOnly Property PPop3MsgGuid(ByVal idx As Integer) As String
        Get
            Try
                Return Me.moMsgList.Item(idx - 1).UniqueId
            Catch ex As Exception
                Throw New ApplicationException("message index out of bounds")
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the size, in bytes, of a message.
    ''' Return values:
    ''' &gt;= 0: the size
    ''' == -1: index out of bounds
    ''' == -2: no message list available
    ''' </summary>
    ''' <param name="idx">The index of the message.</param>
    Public ReadOnly Property PPop3MsgSize(ByVal idx As Integer) As Integer
        Get
            If Not Me.moMsgList Is Nothing Then
                If idx <= Me.moMsgList.Count Then
                    Return Me.moMsgList.Item(idx - 1).Length
                Else
                    Return -1
                End If
            Else
                Return -2
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get / Set the value of the Subject header.
    ''' </summary>
    ''' <param name="fFromHdrs">True if from the headers.</param>
    ''' <value>The new value for the Subject header</value>
    Public Property PIncSubject(ByVal fFromHdrs As Boolean) As String
        Get
            If fFromHdrs Then
                If Me.momailMsgHeaders Is Nothing Then Return String.Empty
                Return Me.CleanSubject(Me.MessageSubjectSafe(Me.momailMsgHeaders))
            Else
                If Me.moMailMsg Is Nothing Then Return String.Empty
                Return Me.CleanSubject(Me.MessageSubjectSafe(Me.moMailMsg))
            End If
        End Get
        Set(ByVal value As String)
            If fFromHdrs Then
                If Not Me.momailMsgHeaders Is Nothing Then Me.momailMsgHeaders.Subject = value
            Else
                If Not Me.moMailMsg Is Nothing Then Me.moMailMsg.Subject = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks through all the headers of the message and return those which share the same name.
    ''' </summary>
    ''' <param name="fFromHdr">Indicates if it comes from the headers</param>
    ''' <param name="strHdrName">Name of the properties</param>
    ''' <returns>Return the raw values of the properties</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PIncMsgHdrX(ByVal fFromHdr As Boolean, ByVal strHdrName As String) As String()
        Get
            Dim aValues() As String = Nothing : Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)

            For Each momh As MimeHeader In oMsg.Headers
                If String.Compare(momh.Name, strHdrName, True) = 0 Then
                    If IsNothing(aValues) Then
                        ReDim aValues(0)
                    Else
                        ReDim Preserve aValues(aValues.Length)
                    End If
                    aValues(aValues.Length - 1) = momh.Raw
                End If

            Next

            Return aValues
        End Get
    End Property
    Public ReadOnly Property PIncMessageID(ByVal fFromHdr As Boolean) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            Try
                ' First we look at whether a "Message-ID" field has been used
                ' to identify the message.
                Dim strMessageID As String = String.Empty
                If Not oMsg.MessageId Is Nothing Then strMessageID = oMsg.MessageId.Id
                If String.IsNullOrEmpty(strMessageID) Then
                    Dim strCandid As String = String.Empty
                    If Not oMsg.Date Is Nothing Then strCandid = oMsg.Date.ToString
                    If String.IsNullOrEmpty(strCandid) Then
                        If Not oMsg.Headers.Item("Received") Is Nothing Then strCandid = oMsg.Headers.Item("Received").Raw
                        If String.IsNullOrEmpty(strCandid) AndAlso Not String.IsNullOrEmpty(Me.MessageSubjectSafe(oMsg)) Then
                            strCandid = Me.MessageSubjectSafe(oMsg)
                            ' Get the 29 first characters
                            If (Not String.IsNullOrEmpty(strCandid)) AndAlso strCandid.Length > 30 Then strCandid = strCandid.Substring(0, 29)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(strCandid) Then
                        strCandid = strCandid.Trim
                        strCandid = strCandid.Replace(" "c, String.Empty)
                        strCandid = strCandid.Replace(";"c, String.Empty)
                        strCandid = strCandid.Replace(","c, String.Empty)
                        strCandid = strCandid.Replace("<", String.Empty)
                        strCandid = strCandid.Replace(">", String.Empty)
                        strCandid = strCandid.Replace("(", String.Empty)
                        strCandid = strCandid.Replace(")", String.Empty)
                        strCandid = strCandid.Replace("["c, String.Empty)
                        strCandid = strCandid.Replace("]"c, String.Empty)
                        strCandid = strCandid.Replace("""", String.Empty)
                        strCandid = strCandid.Replace("'"c, String.Empty)
                        strCandid = strCandid.Replace("/"c, String.Empty)
                        strCandid = strCandid.Replace(":"c, String.Empty)
                        strCandid = strCandid.Replace(Chr(9), String.Empty)
                    End If
                    Return "<" & Me.PIncFrom(fFromHdr, 0, MailAddressField.Address) & "__" & strCandid & ">"
                Else
                    Return strMessageID
                End If
            Catch ex As Exception
                Return String.Format("<Exception_MsgID_{0}>", Replace(ex.Message, " ", "_"))
            End Try
        End Get
    End Property


    Public ReadOnly Property PIncFrom(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
            If oMsg.From.Count > 0 And index < oMsg.From.Count Then
                Return Me.GetAddressField(oMsg.From.Item(index), enumField)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property PIncFromCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
            If Not oMsg.From Is Nothing Then Return oMsg.From.Count
            Return 0
        End Get
    End Property
    Public ReadOnly Property PIncTo(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
            Return Me.GetAddressField(oMsg.To.Item(index), enumField)
        End Get
    End Property
    Public ReadOnly Property PIncToCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
            If Not oMsg.To Is Nothing Then Return oMsg.To.Count
            Return 0
        End Get
    End Property
    Public ReadOnly Property PIncReplyTo(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            Return Me.GetAddressField(oMsg.ReplyTo.Item(index), enumField)
        End Get
    End Property
    Public ReadOnly Property PIncReplyToCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            If Not oMsg.ReplyTo Is Nothing Then Return oMsg.ReplyTo.Count
            Return 0
        End Get
    End Property

    Public ReadOnly Property PIncCc(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            Return Me.GetAddressField(oMsg.CC.Item(index), enumField)
        End Get
    End Property
    Public ReadOnly Property PIncCcCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
            If Not oMsg.CC Is Nothing Then Return oMsg.CC.Count
            Return 0
        End Get
    End Property

    Public ReadOnly Property PIncMsgHeaderValue(ByVal fFromHdr As Boolean, ByVal strIndex As String) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            If oMsg.Headers.Item(strIndex) Is Nothing Then
                Return String.Empty
            Else
                Return Me.CleanAddressHeader(oMsg.Headers.Item(strIndex).Raw)
            End If
        End Get
    End Property
    Public ReadOnly Property PIncMsgHeaderValueByIdx(ByVal fFromHdr As Boolean, ByVal intIndex As Integer) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            Return Me.CleanAddressHeader(oMsg.Headers.Item(intIndex).Raw)
        End Get
    End Property
    Public ReadOnly Property PIncMsgHeaderText(ByVal fFromHdr As Boolean) As String
        Get

            If fFromHdr Then
                If String.IsNullOrEmpty(mstrMsgHeaderText) Then
                    If momailMsgHeaders Is Nothing Then Return String.Empty
                    Dim strOut As String = String.Empty
                    For Each mimhdr As MimeHeader In momailMsgHeaders.Headers
                        strOut = strOut & mimhdr.Name & ": " & mimhdr.Raw.Replace(Chr(9), " "c) & vbNewLine
                    Next
                    Return strOut
                Else
                    Return Me.mstrMsgHeaderText
                End If
            Else
                If Me.moMailMsg Is Nothing Then Return String.Empty
                Dim strOut As String = String.Empty
                For Each mimhdr As MimeHeader In moMailMsg.Headers
                    strOut = strOut & mimhdr.Name & ": " & mimhdr.Raw.Replace(Chr(9), " "c) & vbNewLine
                Next
                Return strOut
            End If
        End Get
    End Property

    Public ReadOnly Property PIncMsgHeaderName(ByVal fFromHdr As Boolean, ByVal intIndex As Integer) As String
        Get
            Dim oMsg As MailMessage = WhichMessage(fFromHdr)
            Return Me.CleanAddressHeader(oMsg.Headers.Item(intIndex).Name)
        End Get
    End Property
    Public ReadOnly Property PIncMsgHeaderCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMsgHdr As MailMessage = WhichMessage(fFromHdr)
            If Not oMsgHdr Is Nothing Then
                Try
                    Return oMsgHdr.Headers.Count
                Catch ex As Exception
                    Return 0
                End Try
            End If
            Return 0
        End Get
    End Property
    Public Property PIncHtmlText() As String
        Get
            If moMailMsg.HasBodyHtml Then
                Return moMailMsg.BodyHtml
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            moMailMsg.BodyHtml = value
        End Set
    End Property
    Public Property PIncBodyText() As String
        Get
            If moMailMsg.HasBodyText Then
                Return moMailMsg.BodyText
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            moMailMsg.BodyText = value
        End Set
    End Property
    Public ReadOnly Property PIncIsSigned() As Boolean
        Get
            Return moMailMsg.IsSigned
        End Get
    End Property

    Public ReadOnly Property PIncIsEncrypted() As Boolean
        Get
            Return moMailMsg.IsEncrypted
        End Get
    End Property
    Public ReadOnly Property PIncAttachmentCount() As Integer
        Get
            Return moMailMsg.Attachments.Count
        End Get
    End Property
    Public ReadOnly Property PIncAttachmentCount4Msg(ByVal idxAtt As Integer) As Integer
        Get
            Try
                If moMailMsg.Attachments.Item(idxAtt).ContentMessage Is Nothing Then
                    Return 0
                Else
                    Dim oAttCol As AttachmentCollection = moMailMsg.Attachments.Item(idxAtt).ContentMessage.Attachments
                    ' Necessary? Can the Attachments member be Nothing?
                    If oAttCol Is Nothing Then Return 0
                    Return oAttCol.Count
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property PIncResourceCount4Msg(ByVal idxAtt As Integer) As Integer
        Get
            Try
                If moMailMsg.Attachments.Item(idxAtt).ContentMessage Is Nothing Then
                    Return 0
                Else
                    Dim oRessCol As LinkedResourceCollection = moMailMsg.Attachments.Item(idxAtt).ContentMessage.Resources
                    ' Necessary? Can the Resources member be Nothing?
                    If oRessCol Is Nothing Then Return 0
                    Return oRessCol.Count
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property PIncResourceCount() As Integer
        Get
            Return moMailMsg.Resources.Count
        End Get
    End Property

    Public ReadOnly Property PIncAttachmentData(ByVal idx As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            Dim oAtt As Attachment = Me.moMailMsg.Attachments.Item(idx)
            Return AttachmentData(oAtt, enumAttField)
        End Get
    End Property
    Public ReadOnly Property PIncAttachmentData4Msg(ByVal idxMain As Integer, ByVal idxAtt As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            ' There are 2 levels of attachments
            ' Consider the xxx.p7m is one of the attachment of "moMailMsg"
            ' and that it's an attachment of type "message/rfc822".
            ' This means that this attachement has attachments. These are
            ' attachments in the encrypted message.
            ' Main Message
            '   + Signed/Encrypted attachment (MediaType: application\xxx.p7m)
            '       + Embedded message (MediaType: message/rfc822)
            '           + Attachments of embedded message
            Dim oAtt As Attachment = Me.moMailMsg.Attachments.Item(idxMain).ContentMessage.Attachments.Item(idxAtt)
            Return AttachmentData(oAtt, enumAttField)
        End Get
    End Property
    Public ReadOnly Property PIncResourceData(ByVal idx As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            Dim oRess As LinkedResource = Me.moMailMsg.Resources.Item(idx)
            Return ResourceData(oRess, enumAttField)
        End Get
    End Property
    Public ReadOnly Property PIncResourceData4Msg(ByVal idxMain As Integer, ByVal idxRes As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            Dim oRess As LinkedResource = Me.moMailMsg.Attachments.Item(idxMain).ContentMessage.Resources.Item(idxRes)
            Return ResourceData(oRess, enumAttField)
        End Get
    End Property

#End Region    ' Properties2
#Region "Functions"
    Private Function Pop3ExceptionErrMsg(ByVal ex As Exception, ByVal strFunction As String, ByRef fTimeOut As Boolean, ByRef fDisconnected As Boolean) As String
        fTimeOut = False : fDisconnected = False
        If TypeOf (ex) Is Pop3Exception Then
            Dim pop3Ex As Pop3Exception = CType(ex, Pop3Exception)

            Select Case pop3Ex.Status
                Case Rebex.Net.Pop3ExceptionStatus.Timeout
                    Dim strResp As String = mstrResponse
                    If Not String.IsNullOrEmpty(strResp) AndAlso strResp.StartsWith("pass", StringComparison.OrdinalIgnoreCase) Then
                        strResp = "PASS **********"
                    End If
                    fTimeOut = True
                    Return String.Format("{0} / {1} ({2}, Rbx)", ex.Message, strResp, strFunction)
                Case Rebex.Net.Pop3ExceptionStatus.AsyncError
                    If pop3Ex.InnerException Is Nothing Then
                        Return String.Format("{0} / {1} (Rbx/{2})", ex.Message, strFunction, pop3Ex.Status)
                    Else
                        Return Me.Pop3ExceptionErrMsg(pop3Ex.InnerException, strFunction & "/AsyncError", fTimeOut, fDisconnected)
                    End If
                Case Rebex.Net.Pop3ExceptionStatus.ProtocolError, Rebex.Net.Pop3ExceptionStatus.ServerProtocolViolation
                    If ex.Message.Length > 5 And mstrResponse.EndsWith(ex.Message, StringComparison.InvariantCultureIgnoreCase) Then
                        Return String.Format("{0} ({1}, Rbx/{2})", ex.Message, strFunction, pop3Ex.Status)
                    Else
                        Return String.Format("{0}, Server response: {1} ({2}, Rbx/{3})", ex.Message, mstrResponse, strFunction, pop3Ex.Status)
                    End If
                Case Else
                    'other
                    Return String.Format("{0} ({1}, Rbx/{2})", ex.Message, strFunction, pop3Ex.Status)
            End Select
        ElseIf TypeOf (ex) Is NetworkSessionException Then
            Dim nwSessEx As Rebex.Net.NetworkSessionException = CType(ex, Rebex.Net.NetworkSessionException)
            fDisconnected = True
            Return String.Format("{0} ({1}, NwSess)", ex.Message, strFunction)
        Else
            Return String.Format("{0} ({1}, Gen)", ex.Message, strFunction)
        End If
    End Function
    Private Function SmtpExceptionErrMsg(ByVal ex As Exception, ByVal strFunction As String, ByVal oSmtpStatus As oclVBSmtpParms) As String
        If TypeOf (ex) Is SmtpException Then
            Dim smtpEx As SmtpException = CType(ex, SmtpException)
            Select Case smtpEx.Status
                Case SmtpExceptionStatus.ConnectFailure
                    Return String.Format("{0} / {1} ({2}, Rbx)", ex.Message, oSmtpStatus.PServerResponse, strFunction)
                Case SmtpExceptionStatus.AsyncError
                    If smtpEx.InnerException Is Nothing Then
                        Return String.Format("{0} ({1}, Rbx)", ex.Message, strFunction)
                    Else
                        Dim strOut As String = String.Format("AsyncError: {0} ({1}, Rbx)", ex.InnerException.Message, strFunction)
                        oSmtpStatus.PServerResponse = strOut
                        Return strOut
                    End If
                Case Else
                    Return String.Format("{0} ({1}, Rbx)", Me.SmtpErrExceptionMsgRaw(smtpEx), strFunction)
            End Select
        Else
            Return String.Format("{0} ({1}, Gen)", ex.Message, strFunction)
        End If
    End Function

    ''' <summary>
    ''' As the Smtp.LastCommand mechanism is not clear (sometimes it returns
    ''' whatever is send), the easier way is to take these informations from
    ''' the Rawdata if available.
    ''' </summary>
    ''' <param name="ex">The exception that occured</param>
    ''' <returns>Message or .Response.Raw if available.</returns>
    ''' <remarks></remarks>
    Private Function SmtpErrExceptionMsgRaw(ByVal ex As Exception) As String
        If TypeOf (ex) Is SmtpException Then
            Dim smtpEx As SmtpException = CType(ex, SmtpException)
            If IsNothing(smtpEx.Response) OrElse String.IsNullOrEmpty(smtpEx.Response.Raw) Then
                Return smtpEx.Message
            Else
                Return smtpEx.Response.Raw
            End If
        Else
            Return ex.Message
        End If
    End Function
#End Region    ' Functions

#Region "Eventhandlers Rebex Pop3"
    Private Sub POP3_CommandSend(ByVal sender As Object, ByVal e As Pop3CommandSentEventArgs) Handles moPop3.CommandSent
        mstrResponse = e.Command
        Try
            RaiseEvent EPop3DataSent(e.Command)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub POP3_ResponseRead(ByVal sender As Object, ByVal e As Pop3ResponseReadEventArgs) Handles moPop3.ResponseRead
        mstrResponse = e.Response
        Try
            RaiseEvent EPop3DataReceived(e.Response)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Trims the header value.
    ''' </summary>
    ''' <param name="strDirtyHeader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CleanAddressHeader(ByVal strDirtyHeader As String) As String
        If String.IsNullOrEmpty(strDirtyHeader) Then Return String.Empty

        Return strDirtyHeader.Trim
    End Function

    Private Function MailAddr2String(ByVal mailAddr As MailAddress) As String
        Return mailAddr.ToString
    End Function

    Private Sub moPop3_StateChanged(ByVal sender As Object, ByVal e As Pop3StateChangedEventArgs) _
        Handles moPop3.StateChanged
        If e.NewState = Rebex.Net.Pop3State.Disconnected AndAlso (Not e.OldState = Rebex.Net.Pop3State.Disconnected) _
        AndAlso (Not e.OldState = Rebex.Net.Pop3State.Connecting) _
        AndAlso ((Not Me.mfPop3DisconnectInProgress) And (Not Me.mfPop3ConnectionInProgress)) Then
            RaiseEvent EPop3Disconnected(CType(e.OldState, Pop3State))
        End If
    End Sub


    Private Sub Pop3_TransferProgress(ByVal sender As Object, ByVal e As Pop3TransferProgressEventArgs) _
        Handles moPop3.TransferProgress
        RaiseEvent EPop3Progress(e.BytesTransferred, e.BytesSinceLastEvent)
    End Sub


#End Region    ' Eventhandlers Rebex Pop3

#Region "PMG functions incoming"


    '======================================================================================
    ' Some PMG utility functions for the incoming message
    Public Function M_ConstructMessage(ByVal fUseHdr As Boolean, ByVal strMsgSource As String) As Boolean
        ' Transforms the input data into a MailMessage
        '
        Dim oStream As New System.IO.MemoryStream
        ' First we write the message into a StreamWriter
        Dim sw As New System.IO.StreamWriter(oStream, System.Text.Encoding.ASCII)
        sw.Write(strMsgSource)
        sw.Flush()

        ' Reset pointer to first byte
        oStream.Position = 0
        Dim mailMsg As New MailMessage
        Try
            Try
                ' and then we load from the stream
                mailMsg.Load(oStream)
            Catch exLoad As Exception
                Me.MailMsgLoadErrEvent(mailMsg, exLoad.Message)
                oStream.Position = 0
                mailMsg.Load(oStream)
            End Try
            Return True
        Catch ex As Exception
            Throw New ApplicationException("Construct message: " & ex.Message)
        Finally
            If fUseHdr = True Then
                Me.momailMsgHeaders = Nothing
                Me.momailMsgHeaders = mailMsg
            Else
                Me.moMailMsg = Nothing
                Me.moMailMsg = mailMsg
            End If
            sw.Close()
            sw = Nothing
            oStream = Nothing
        End Try
    End Function

    Public Sub M_ConstructVCheckMsg(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strMsgBody As String, ByVal strAttachmentName As String, ByVal strAttachmentContent As String, ByVal strSaveToTempFile As String)
        Dim mailMsg As New MailMessage
        Try
            mailMsg.From.Add(strFrom)
            mailMsg.To = strTo
            mailMsg.Subject = strSubject
            mailMsg.BodyText = strMsgBody

            Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII
            Dim att As New Attachment(enc.GetBytes(strAttachmentContent), strAttachmentName)
            att.FileName = strAttachmentName
            mailMsg.Attachments.Add(att)
        Catch ex As Exception
            Throw New ApplicationException("Error making VCheck message: " & ex.Message)
        End Try
        Try
            mailMsg.Save(strSaveToTempFile, MailFormat.Mime)
        Catch ex As Exception
            Throw New System.IO.IOException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Constructs the Incoming message from the
    ''' parameters of the Content-check test.
    ''' </summary>
    ''' <param name="strFrom">From address</param>
    ''' <param name="strHeaderName">Name of an additional header</param>
    ''' <param name="strHeaderValue">Value of the additional header</param>
    ''' <param name="strSubject">Subject</param>
    ''' <param name="strHtml">Html fake body</param>
    ''' <param name="strAtts">Attachments, sep. by ";"</param>
    ''' <returns>True if successful, False otherwise</returns>
    ''' <remarks></remarks>
    Public Function M_ConstructContentcheckMsg(ByVal strFrom As String, ByVal strHeaderName As String, ByVal strHeaderValue As String, ByVal strSubject As String, ByVal strHtml As String, ByVal strAtts As String) As Boolean
        Dim oMailMsg As New MailMessage

        ' From
        If Not String.IsNullOrEmpty(strFrom) Then
            Try
                oMailMsg.From.Add(strFrom)
            Catch ex As Exception
                Throw New ApplicationException("[1]From address seems to have incorrect syntax. " & ex.Message)
            End Try
        End If

        ' Header
        If Not String.IsNullOrEmpty(strHeaderName) And Not String.IsNullOrEmpty(strHeaderValue) Then
            oMailMsg.Headers.Add(strHeaderName, strHeaderValue)
        End If

        ' Subject
        If Not String.IsNullOrEmpty(strSubject) Then
            oMailMsg.Subject = strSubject
        End If

        'Body
        If Not String.IsNullOrEmpty(strHtml) Then
            oMailMsg.BodyHtml = strHtml
        End If

        ' Attachment
        If Not String.IsNullOrEmpty(strAtts) Then
            Dim aAtts() As String = strAtts.Split(";"c)
            For i As Integer = LBound(aAtts) To UBound(aAtts)
                Dim oAtt As New Attachment
                oAtt.SetContent("n'importe quoi", "application/octet-stream")
                oAtt.FileName = aAtts(i)
                oMailMsg.Attachments.Add(oAtt)
                oAtt = Nothing
            Next
        End If

        Me.moMailMsg = oMailMsg

        Return True
    End Function
    ''' <summary>
    ''' Makes a MimeMessage out of a MailMessage.
    ''' </summary>
    ''' <param name="mailMsg">The received message</param>
    ''' <returns>A MimeMessage corresponding to the mailMsg.</returns>
    ''' <remarks></remarks>
    Private Function MailMsg2Mime(ByVal mailMsg As MailMessage) As Rebex.Mime.MimeMessage
        Dim oStream As New System.IO.MemoryStream

        ' Save the mailmessage to the stream
        mailMsg.Save(oStream)
        oStream.Flush()
        ' Reset stream position
        oStream.Position = 0

        Dim mimMsg As New MimeMessage

        Me.SetOptions4MimeMsg(mimMsg)
        mimMsg.Load(oStream)

        Return mimMsg
    End Function


    ''' <summary>
    ''' Returns the first or the second part of the mediatype (= "image/tiff")
    ''' </summary>
    ''' <param name="strMediaType">A mediatype (content-type); i.e.: "image/tiff"</param>
    ''' <param name="idx">0 for the main group; 1 for the sub group.</param>
    ''' <returns>Part of the media type.</returns>
    ''' <remarks></remarks>
    Private Function ParseMediaType(ByVal strMediaType As String, ByVal idx As Integer) As String
        If String.IsNullOrEmpty(strMediaType) Then Return String.Empty

        Dim aMedia() As String = strMediaType.Split("/"c)
        If idx < aMedia.Length Then Return aMedia(idx) Else Return String.Empty
    End Function

    ''' <summary>Returns an information about the attachment. The info to get is given by the enumAttField value.</summary>
    ''' <param name="att">The attachment.</param>
    ''' <param name="enumAttField">Determines the information to get back.</param>
    ''' <returns>A string that contains the information requested by the enumAttField values.</returns>
    ''' <remarks></remarks>
    Private Function AttachmentData(ByVal att As Attachment, ByVal enumAttField As MailAttachmenField) As String
        Select Case enumAttField
            Case MailAttachmenField.Displayname
                ' The (optional) name for the attachment
                Return att.DisplayName
            Case MailAttachmenField.Filename
                ' The name of the attached file
                Return att.FileName
            Case MailAttachmenField.MediaType
                Return att.ContentType.MediaType
            Case MailAttachmenField.ContentType
                ' Return the main part of the media type
                ' i.e.: Returns "markup" when ContentType.MediaType is "markup/plain"
                Return Me.ParseMediaType(att.ContentType.MediaType, 0)
            Case MailAttachmenField.ContentSubType
                ' Return the sub part of the media type
                ' i.e.: Returns "plain" when ContentType.MediaType is "markup/plain"
                Return Me.ParseMediaType(att.ContentType.MediaType, 1)
            Case Else
                Throw New ApplicationException("AttachmentData: invalid Field value")
        End Select
    End Function

    ''' <summary>
    ''' Returns the value of the attribute "filename" of a resource
    ''' </summary>
    ''' <param name="resou"></param>
    ''' <returns>Usually it will be an empty string</returns>
    ''' <remarks></remarks>
    Private Function GetFilename4Resource(ByVal resou As LinkedResource) As String
        Dim strFilename As String = String.Empty
        Try
            If Not resou.ContentDisposition Is Nothing Then
                strFilename = resou.ContentDisposition.FileName
            End If
        Catch
        End Try

        If String.IsNullOrEmpty(strFilename) AndAlso Not resou.ContentType Is Nothing Then
            strFilename = resou.ContentType.Parameters.Item("name")
        End If

        Return strFilename
    End Function

    ''' <summary>Returns an information about the resource. The info to get is given by the enumAttField value.</summary>
    ''' <param name="resou">The resource.</param>
    ''' <param name="enumAttField">Determines the information to get back.</param>
    ''' <returns>A string that contains the information requested by the enumAttField values.</returns>
    ''' <remarks></remarks>
    Private Function ResourceData(ByVal resou As LinkedResource, ByVal enumAttField As MailAttachmenField) As String
        Select Case enumAttField
            Case MailAttachmenField.Displayname
                ' The (optional) name for the attachment
                Return Me.GetFilename4Resource(resou)
            Case MailAttachmenField.Filename
                ' The name of the attached file
                Return Me.GetFilename4Resource(resou)
            Case MailAttachmenField.MediaType
                Return resou.ContentType.MediaType
            Case MailAttachmenField.ContentType
                ' Return the main part of the media type
                ' i.e.: Returns "markup" when ContentType.MediaType is "markup/plain"
                Return Me.ParseMediaType(resou.ContentType.MediaType, 0)
            Case MailAttachmenField.ContentSubType
                ' Return the sub part of the media type
                ' i.e.: Returns "plain" when ContentType.MediaType is "markup/plain"
                Return Me.ParseMediaType(resou.ContentType.MediaType, 1)
            Case Else
                Throw New ApplicationException("ResourceData: invalid Field value")
        End Select
    End Function

#End Region    ' PMG functions incoming

#Region "Eventhandlers Rebex Smtp"

    Private Sub SMTP_CommandSent(ByVal sender As Object, ByVal e As SmtpCommandSentEventArgs) _
        Handles moSmtp.CommandSent
        Me.mstrLastSmtpCommand = e.Command
        RaiseEvent ESmtpCommandSent(e.Command)
    End Sub
    Private Sub SMTP_ResponseRead(ByVal sender As Object, ByVal e As SmtpResponseReadEventArgs) _
        Handles moSmtp.ResponseRead
        RaiseEvent ESmtpDataReceived(e.Response)
    End Sub
    Private Sub SMTP_Progress(ByVal sender As Object, ByVal e As SmtpTransferProgressEventArgs) _
        Handles moSmtp.TransferProgress
        RaiseEvent ESmtpProgress(e.BytesTransferred, e.BytesSinceLastEvent)
    End Sub
    Private Sub moSmtp_RejectedRecipient(ByVal sender As Object, ByVal e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtp.RejectedRecipient
        RaiseEvent ESmtpRejectedRecipient(e.Recipient, e.Response.Raw)
        e.Ignore = False
    End Sub

#End Region    ' Eventhandlers Rebex Smtp

#Region "Incoming message"
    ''' <summary>
    ''' Remove Chr(0) to Chr(31) (CRLF, ...), TAB is replaced by SP.
    ''' </summary>
    ''' <param name="rawSubject">The dirty Subject.</param>
    ''' <returns>The cleaned subject.</returns>
    ''' <remarks></remarks>
    Private Function CleanSubject(ByVal rawSubject As String) As String
        If String.IsNullOrEmpty(rawSubject) Then Return String.Empty

        Dim strb As New StringBuilder(rawSubject)
        For i As Integer = 0 To Asc(" "c) - 1
            If i = Asc(vbTab) Then
                strb = strb.Replace(Chr(i), " "c)
            Else
                strb = strb.Replace(Chr(i).ToString, String.Empty)
            End If
        Next
        Return CStr(strb.ToString)
    End Function

    ''' <summary>
    ''' Tries to retrieve the Subject.
    ''' </summary>
    ''' <param name="mailMsg">The MailMessage</param>
    ''' <returns>Returns the value of the "Subject" header.</returns>
    ''' <remarks>
    ''' As the dot net library sometimes reports an exception 
    ''' when the header could not be parsed and as the message content
    ''' should be kept intact, we should trap this exception be able to
    ''' retrieve the raw "Subject" so we can display the DIR listing
    ''' with as much information as possible.
    ''' </remarks>
    Private Function MessageSubjectSafe(ByVal mailMsg As MailMessage) As String
        Try
            Return mailMsg.Subject
        Catch ex As Exception
            Return mailMsg.Headers.Item("subject").Raw
        End Try
    End Function
    Private Sub moMailMsg_UnparsableHeader(ByVal sender As Object, ByVal e As Rebex.Mime.MimeUnparsableHeaderEventArgs) _
    Handles moMailMsg.UnparsableHeader
        e.Ignore = True
        RaiseEvent EMsgUnparsebleHeader(False, e.Name, e.Raw, e.Error.Message, e.Status.ToString)
    End Sub
    Private Sub momailMsgHeaders_UnparsableHeader(ByVal sender As Object, ByVal e As Rebex.Mime.MimeUnparsableHeaderEventArgs) _
    Handles momailMsgHeaders.UnparsableHeader
        RaiseEvent EMsgUnparsebleHeader(True, e.Name, e.Raw, e.Error.Message, e.Status.ToString)
    End Sub
    Private Sub moLogWriterEvent_ETrace(ByVal strData As String) Handles moLogWriterEvent.ETrace
        RaiseEvent ETrace(strData)
    End Sub

#Region "Pop3 - Connection"
    Public Function M_Pop3Connect(ByVal strHost As String, ByVal intPort As Integer, _
        ByVal intDelaySinceLastLogin As Integer, ByVal strUser As String, ByVal strPwd As String, _
        ByVal enuSSLOption As oclVBSmtpClient.SSLOption, ByRef strErrMsg As String) As Boolean

        'Store the parms
        mstrHost = strHost
        mstrUser = strUser
        mstrPwd = strPwd

        If moPop3.State = Rebex.Net.Pop3State.Disposed Then
            Dim intTimeout As Integer = moPop3.Timeout
            moPop3 = New Pop3
            moPop3.Timeout = intTimeout
            moPop3.Settings.IgnoreInvalidEndings = True
            moPop3.Settings.IgnoreUnparsableHeaders = True
            moPop3.Settings.IgnoreUnparsableSignatures = True
        End If

        mstrResponse = String.Empty
        Me.moMsgList = Nothing
        Me.mintMessageCount = 0
        Me.mfPop3ConnectionInProgress = False
        Me.mfTryUIDL = True

        Me.moPop3ServerParms.PstrSslCertCheckResult = String.Empty
        Me.mstrPop3SSLConnectionInfo = String.Empty

        Select Case Me.menumPop3Traceoption
            Case TraceOption.None
                ' Only if the class used instructs the PMG to deny the
                ' connection if the previous login was too close
                ' so a delay is passed
                If intDelaySinceLastLogin > 0 Then
                    moPop3.LogWriter = New CPmgParseCapa
                Else
                    moPop3.LogWriter = Nothing
                End If
            Case TraceOption.ToFileHexencode
                If Not String.IsNullOrEmpty(mstrPop3TraceFile) Then
                    moPop3.LogWriter = New FileLogWriter(mstrPop3TraceFile, LogLevel.Verbose)
                End If
            Case TraceOption.ToFileCleartext
                If Not String.IsNullOrEmpty(mstrPop3TraceFile) Then
                    moPop3.LogWriter = New oclVBLannetraLogwriterClear(mstrPop3TraceFile, True)
                End If
            Case TraceOption.ToEvent
                moLogWriterEvent = New oclVBLannetraLogwriterEvent
                moPop3.LogWriter = Me.moLogWriterEvent
        End Select

        Try
            Dim intPortcheck As Integer = intPort
            Dim enumSslMode As SslMode = SslMode.None
            Dim svSSL As New TlsParameters
            Select Case enuSSLOption And Not oclVBSmtpClient.SSLOption.SSLCheckCertificate
                Case 0
                    If intPort = -1 Then intPortcheck = 110
                Case Else
                    If (enuSSLOption And oclVBSmtpClient.SSLOption.SSLCheckCertificate) <> oclVBSmtpClient.SSLOption.SSLCheckCertificate Then
                        moPop3.Settings.SslServerCertificateVerifier = New CCertVerif(Me.moPop3ServerParms)
                    End If
                    If Me.PSslAllowAllSuites Then moPop3.Settings.SslAllowedSuites = TlsCipherSuite.All
                    If Me.PSslAllowAllVersions Then moPop3.Settings.SslAllowedVersions = TlsVersion.Any
                    Select Case enuSSLOption And Not oclVBSmtpClient.SSLOption.SSLCheckCertificate
                        Case oclVBSmtpClient.SSLOption.SSLImplicit
                            enumSslMode = SslMode.Implicit
                            If intPort = -1 Then intPortcheck = 995
                        Case oclVBSmtpClient.SSLOption.SSLExplicit
                            enumSslMode = SslMode.Explicit
                            If intPort = -1 Then intPortcheck = 110
                        Case Else
                            strErrMsg = String.Format("SSL option ({0} not supported)", enuSSLOption)
                            Return False
                    End Select
            End Select
            Legacy.Pop3Extensions.BeginConnect(moPop3, strHost, intPortcheck, enumSslMode, AddressOf AsyncConnectDone, intDelaySinceLastLogin)
            Me.mfPop3ConnectionInProgress = True
            Return True
        Catch ex As Exception
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "Connect/Sync", Timeout, Disconnected)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Called for finishing an async Connect (+Login) operation.
    ''' Notify the PMG main app that the connection has been established.
    ''' </summary>
    ''' <param name="asyncResult">The response we get back by the 
    ''' async connect.</param>
    ''' <remarks></remarks>
    Private Sub AsyncConnectDone(ByVal asyncResult As IAsyncResult)
        Dim fOK As Boolean = True
        Dim strErrMsg As String = String.Empty
        Try
            Legacy.Pop3Extensions.EndConnect(Me.moPop3, asyncResult)

            Try
                If Not Me.moPop3.TlsSocket Is Nothing AndAlso Not Me.moPop3.TlsSocket.Cipher Is Nothing Then
                    Me.mstrPop3SSLConnectionInfo = Me.moPop3.TlsSocket.Cipher.ToString
                End If
            Catch ex As Exception
                Me.mstrPop3SSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
            End Try

            ' Check if we receive the "logging delay" from PMG Core
            Dim intDelaySinceLastLogin As Integer = CType(asyncResult.AsyncState, Integer)
            If Not Me.moPop3.LogWriter Is Nothing AndAlso TypeOf Me.moPop3.LogWriter Is CPmgParseCapa Then
                Dim oCapa As CPmgParseCapa = CType(Me.moPop3.LogWriter, CPmgParseCapa)
                Dim strLoginDelay As String = String.Empty
                If oCapa.P_GetValue(CPmgParseCapa.CAPAPARM_LoginDelay, strLoginDelay) Then
                    Dim intLoginDelay As Integer
                    ' < 1h ?
                    If Int32.TryParse(strLoginDelay, intLoginDelay) AndAlso intLoginDelay <= (60 * 60) AndAlso _
                                intDelaySinceLastLogin < intLoginDelay Then
                        strErrMsg = String.Format("LOGIN-DELAY: login delay not yet elapsed (LOGIN-DELAY={0})", strLoginDelay)
                        fOK = False
                    End If
                End If
                Me.moPop3.LogWriter = Nothing
            End If

            If fOK Then
                Legacy.Pop3Extensions.BeginLogin(moPop3, Me.mstrUser, Me.mstrPwd, Pop3Authentication.Auto, AddressOf AsyncLoginDone, Nothing)
            Else
                Me.mfPop3ConnectionInProgress = False
                RaiseEvent EPop3ConnectDone(fOK, strErrMsg)
            End If
        Catch ex As Exception
            Me.mfPop3ConnectionInProgress = False
            Dim Disconnected As Boolean = False, Timeout As Boolean = False
            RaiseEvent EPop3ConnectDone(False, Me.Pop3ExceptionErrMsg(ex, "Connect", Timeout, Disconnected))
        End Try
    End Sub

    ''' <summary>
    ''' Gets the messages List.
    ''' </summary>
    Private Sub GetMsgList()
        Dim GetMsgListMode As Pop3ListFields
        If Me.mfTryUIDL Then
            GetMsgListMode = Pop3ListFields.Fast Or Pop3ListFields.UniqueId
        Else
            GetMsgListMode = Pop3ListFields.Fast
        End If

        Legacy.Pop3Extensions.BeginGetMessageList(Me.moPop3, GetMsgListMode, AddressOf AsyncGetMsgListDone, Nothing)
    End Sub
    ''' <summary>
    ''' Asynchronous callback method.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    ''' <remarks></remarks>
    Private Sub AsyncLoginDone(ByVal asyncResult As IAsyncResult)
        Try
            ' Rebex recommends to call EndLogin in a try-catch block:
            ' if Pwd is empty it will raise an unexpected Exception
            ' so raise the pop3 event before
            Legacy.Pop3Extensions.EndLogin(Me.moPop3, asyncResult)

            ' Raising events (no-asynchronous events) is not good: 
            ' it raises an error due to another asynchronous task
            ' that is already running in another thread
            If moPop3.IsAuthenticated Then
                Me.GetMsgList()
            Else
                Me.mfPop3ConnectionInProgress = False
                Dim strErrMsg As String = "Authentication failed"
                If Not String.IsNullOrEmpty(Me.moPop3ServerParms.PstrSslCertCheckResult) Then
                    strErrMsg = strErrMsg & " / Certif. validation: " & Me.moPop3ServerParms.PstrSslCertCheckResult
                End If
                RaiseEvent EPop3ConnectDone(False, strErrMsg)
            End If
        Catch ex As Exception
            Me.mfPop3ConnectionInProgress = False
            Dim Disconnected As Boolean = False, Timeout As Boolean = False
            Dim strErrMsg As String = Me.Pop3ExceptionErrMsg(ex, "Login", Timeout, Disconnected)
            If Not String.IsNullOrEmpty(Me.moPop3ServerParms.PstrSslCertCheckResult) Then
                strErrMsg = strErrMsg & " / Certif. validation: " & Me.moPop3ServerParms.PstrSslCertCheckResult
            End If
            RaiseEvent EPop3ConnectDone(False, strErrMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the messages List and informs the PMG class that
    ''' the connection is OK.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncGetMsgListDone(ByVal asyncResult As IAsyncResult)
        Try
            moMsgList = Legacy.Pop3Extensions.EndGetMessageList(Me.moPop3, asyncResult)
            mintMessageCount = moMsgList.Count

            Dim strErrMsg As String = String.Empty
            If Me.moPop3.IsAuthenticated Then
                strErrMsg = Me.moPop3ServerParms.PstrSslCertCheckResult
            Else
                strErrMsg = "Login failed (in AsyncGetMsgList)"
            End If
            Try
                Me.mfPop3ConnectionInProgress = False
                RaiseEvent EPop3ConnectDone(Me.moPop3.IsAuthenticated, strErrMsg)
            Catch
            End Try
        Catch ex As Exception
            ' If TryUIDL is set to True, the problem may be
            ' because of UIDL are not supported
            ' So, try it again without UIDL
            If mfTryUIDL AndAlso TypeOf (ex) Is Pop3Exception AndAlso _
            CType(ex, Pop3Exception).Status = Pop3ExceptionStatus.ServerProtocolViolation Then
                mfTryUIDL = False
                Try
                    Me.GetMsgList()
                Catch exNoUIDL As Exception
                    Me.mfPop3ConnectionInProgress = False
                    Dim Disconnected As Boolean = False, Timeout As Boolean = False
                    Dim strErrMsg As String = Me.Pop3ExceptionErrMsg(exNoUIDL, "GetMsgList.NoUIDL", Timeout, Disconnected)
                    If Not String.IsNullOrEmpty(Me.moPop3ServerParms.PstrSslCertCheckResult) Then
                        strErrMsg = strErrMsg & " / Certif. validation: " & Me.moPop3ServerParms.PstrSslCertCheckResult
                    End If
                    RaiseEvent EPop3ConnectDone(False, strErrMsg)
                End Try
            Else
                Me.mfPop3ConnectionInProgress = False
                Dim Disconnected As Boolean = False, Timeout As Boolean = False
                Dim strErrMsg As String = Me.Pop3ExceptionErrMsg(ex, "GetMsgList.UIDL", Timeout, Disconnected)
                If Not String.IsNullOrEmpty(Me.moPop3ServerParms.PstrSslCertCheckResult) Then
                    strErrMsg = strErrMsg & " / Certif. validation: " & Me.moPop3ServerParms.PstrSslCertCheckResult
                End If
                RaiseEvent EPop3ConnectDone(False, strErrMsg)
            End If
        End Try
    End Sub
#End Region    ' Connection

#Region "Disconnect"
    ''' <summary>
    ''' Calls the Async Disconnect.
    ''' </summary>
    ''' <param name="strErrMsg">Argument by reference. Filled with the
    ''' error message.</param>
    Public Function M_Pop3Disconnect(ByRef strErrMsg As String) As Boolean
        Me.mfPop3DisconnectInProgress = True
        Try
            Legacy.Pop3Extensions.BeginDisconnect(moPop3, False, AddressOf AsyncDisconnectDone, Nothing)
            Return True
        Catch ex As Exception
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "Disconnect", Timeout, Disconnected)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asynchronous callback method.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncDisconnectDone(ByVal asyncResult As IAsyncResult)
        Try
            Dim strServerResp As String = Legacy.Pop3Extensions.EndDisconnect(moPop3, asyncResult)
            RaiseEvent EPop3DisconnectDone(True, strServerResp)
        Catch ex As Exception
            Try
                Dim Timeout As Boolean = False, Disconnected As Boolean = False
                RaiseEvent EPop3DisconnectDone(False, Me.Pop3ExceptionErrMsg(ex, "Disconnect", Timeout, Disconnected))
            Catch
            End Try
        End Try
        Me.mfPop3DisconnectInProgress = False
        Try
            moPop3.Dispose()
        Catch
        End Try
    End Sub
#End Region    ' Disconnect

#Region "Incoming message"
    Public Sub M_ResetIncomingMsg()
        Me.momailMsgHeaders = Nothing
        Me.moMailMsg = Nothing
        Me.M_MsgClear()
    End Sub
    ''' <summary>
    ''' Transform the flag into the requested message.
    ''' </summary>
    ''' <param name="fFromHdr">True for the headers; False for the body.</param>
    ''' <returns>The resulting Rebex message</returns>
    Private Function WhichMessage(ByVal fFromHdr As Boolean) As MailMessage
        If fFromHdr Then Return Me.momailMsgHeaders Else Return Me.moMailMsg
    End Function

    ''' <summary>
    ''' Deletes a message.
    ''' </summary>
    ''' <param name="intSeqNumber">message sequence number</param>
    ''' <returns>True if successfull (call accepted)</returns>
    Public Function M_DeleteMsg(ByVal intSeqNumber As Integer, ByRef strErrMsg As String) As Boolean
        mstrResponse = String.Empty
        strErrMsg = String.Empty
        Try
            Legacy.Pop3Extensions.BeginDelete(moPop3, intSeqNumber, AddressOf AsyncDeleteMsgDone, Nothing)
            Return True
        Catch ex As Exception
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "DeleteMsg", Timeout, Disconnected)
            Return False
        End Try
    End Function
    Public Function M_DeleteMsgSync(ByVal intSeqNumber As Integer, ByRef strErrMsg As String) As Boolean
        Try
            Me.moPop3.Delete(intSeqNumber)
            Return True
        Catch ex As Exception
            strErrMsg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Asynchronous callback method.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncDeleteMsgDone(ByVal asyncResult As IAsyncResult)
        Try
            Legacy.Pop3Extensions.EndDelete(moPop3, asyncResult)
            RaiseEvent EDeleteMsgDone(True, String.Empty, False)
        Catch ex As Exception
            Try
                Dim bTimeout As Boolean = False, bDisconnected As Boolean = False
                Dim strError As String = Me.Pop3ExceptionErrMsg(ex, "DeleteMsg", bTimeout, bDisconnected)
                RaiseEvent EDeleteMsgDone(False, strError, bTimeout Or bDisconnected)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Gets the message header.
    ''' </summary>
    ''' <param name="intMsg">Message number</param>
    Public Function M_GetMsgHeaders(ByVal intMsg As Integer, ByRef strErrMsg As String) As Boolean
        Dim oStream As New IO.MemoryStream
        strErrMsg = String.Empty
        momailMsgHeaders = Nothing
        moMailMsg = Nothing

        Try
            Legacy.Pop3Extensions.BeginGetMessageHeaders(moPop3, intMsg, oStream, AddressOf AsyncGetMsgHeadersDone, oStream)
            Return True
        Catch ex As Exception
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "GetMsgHdrs/Sync", Timeout, Disconnected)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Asynchronous callback method.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncGetMsgHeadersDone(ByVal asyncResult As IAsyncResult)
        Try
            If Legacy.Pop3Extensions.EndGetMessageHeaders(moPop3, asyncResult) > 0 Then
                Dim oStream As IO.MemoryStream = CType(asyncResult.AsyncState, IO.MemoryStream)
                If oStream Is Nothing Then
                    RaiseEvent EGetMsgHeadersDone(False, _
                        "Failed to retrieve the message headers (no stream)", False)
                Else
                    oStream.Position = 0
                    Dim sr As New IO.StreamReader(oStream, System.Text.Encoding.ASCII)
                    Me.mstrMsgHeaderText = sr.ReadToEnd

                    Me.momailMsgHeaders = New MailMessage
                    Me.SetOptions4MailMsg(Me.momailMsgHeaders, True)
                    oStream.Position = 0
                    Me.momailMsgHeaders.Load(oStream)
                    RaiseEvent EGetMsgHeadersDone(True, String.Empty, False)
                End If
            Else
                RaiseEvent EGetMsgHeadersDone(False, _
                    "Failed to retrieve the message headers (0 bytes)", False)
            End If
        Catch ex As Exception
            Me.momailMsgHeaders = Nothing
            Dim Timeout As Boolean = False, Disconnect As Boolean = False
            Dim strError As String = Me.Pop3ExceptionErrMsg(ex, "GetMsgHdrs", Timeout, Disconnect)
            RaiseEvent EGetMsgHeadersDone(False, strError, Timeout Or Disconnect)
        End Try
    End Sub
    ''' <summary>
    ''' Get message headers synchronously
    ''' </summary>
    ''' <param name="intMsg">Message number</param>
    ''' <param name="strErrMsg">Ref.param. String. Initialized with an error message</param>
    ''' <param name="fTimeout">Ref.param. Boolean. Was False; receives True on timeout</param>
    ''' <returns>True if successfull</returns>
    Public Function M_GetMsgheadersSync(ByVal intMsg As Integer, ByRef strErrMsg As String, ByRef fTimeout As Boolean) As Boolean
        Try
            fTimeout = False : strErrMsg = String.Empty
            Dim oStream As New IO.MemoryStream
            momailMsgHeaders = Nothing
            moMailMsg = Nothing

            If moPop3.GetMessageHeaders(intMsg, oStream) > 0 Then
                If oStream Is Nothing Then
                    strErrMsg = "Failed to retrieve the message headers (no stream)"
                    Return False
                Else
                    oStream.Position = 0
                    Dim sr As New IO.StreamReader(oStream, System.Text.Encoding.ASCII)
                    Me.mstrMsgHeaderText = sr.ReadToEnd

                    Me.momailMsgHeaders = New MailMessage
                    Me.SetOptions4MailMsg(Me.momailMsgHeaders, True)
                    oStream.Position = 0
                    Me.momailMsgHeaders.Load(oStream)

                    Return True
                End If
            Else
                strErrMsg = "Failed to retrieve the message headers (0 bytes)"
                Return False
            End If
        Catch ex As Exception
            Me.momailMsgHeaders = Nothing

            Dim Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "GetMsgHdrs/Sync", fTimeout, Disconnected)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Gets a message.
    ''' </summary>
    ''' <param name="intMsg">Message number</param>
    ''' <param name="strSaveMsgToFile">If not empty, the name of the file where the message should be saved in MIME format.</param>
    Public Function M_GetMsg(ByVal intMsg As Integer, ByVal strSaveMsgToFile As String, _
                             ByVal strPmgVersionPlusKey As String, ByVal strDateForHeader As String, _
                             ByRef strErrMsg As String) As Boolean
        strErrMsg = String.Empty
        If Not (intMsg >= 1 And intMsg <= Me.mintMessageCount) Then
            strErrMsg = "GetMsg, message number out of bounds"
            Return False
        End If

        Try
            Dim oStream As New IO.MemoryStream
            ' Store the temporary file where the message should be saved
            mstrSaveMsgToFile = strSaveMsgToFile
            If Not String.IsNullOrEmpty(strPmgVersionPlusKey) And Not String.IsNullOrEmpty(strDateForHeader) Then
                Dim sw As New IO.StreamWriter(oStream, System.Text.Encoding.ASCII)
                sw.WriteLine("Received: from {0}/{1} by {2} with POP3 protocol (BELBEDOR MailGate {3}); {4}", _
                          Me.mstrHost, Me.mstrUser, Windows.Forms.SystemInformation.ComputerName, strPmgVersionPlusKey, _
                          strDateForHeader)
                sw.Flush()
                sw = Nothing
            End If


            ' We should clear the current MailMessage (if any)
            moMailMsg = Nothing
            Legacy.Pop3Extensions.BeginGetMessage(moPop3, intMsg, oStream, AddressOf AsyncGetMsgDone, oStream)
            Return True
        Catch ex As Exception
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            strErrMsg = Me.Pop3ExceptionErrMsg(ex, "GetMsg", Timeout, Disconnected)
            Return False
        End Try
    End Function

    Private Sub SetOptions4MimeMsg(ByVal oMimeMsg As MimeMessage)
        oMimeMsg.Options = CType(74L, MimeOptions)
    End Sub

    Private Sub SetOptions4MailMsg(ByVal oMailMsg As MailMessage, ByVal fMsgHeaders As Boolean)
        oMailMsg.Options = CType(167780456L, MimeOptions)
        If fMsgHeaders Then
            oMailMsg.Options = oMailMsg.Options Or MimeOptions.OnlyParseHeaders Or MimeOptions.DoNotParseMimeTree
        End If
    End Sub

    ''' <summary>
    ''' Asynchronous callback method.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncGetMsgDone(ByVal asyncResult As IAsyncResult)
        Dim oStream As IO.MemoryStream
        Dim lngReadLength As Long = 0
        Try
            lngReadLength = Legacy.Pop3Extensions.EndGetMessage(moPop3, asyncResult)
        Catch ex As Exception
            Me.moMailMsg = Nothing
            RaiseEvent EUnexpectedError(Pop3State.Downloading, "GetMsgDone1: " & ex.Message)
            Dim Timeout As Boolean = False, Disconnected As Boolean = False
            Dim strErrMsg As String = Pop3ExceptionErrMsg(ex, "GetMsgDone", Timeout, Disconnected)
            RaiseEvent EGetMsgDone(False, strErrMsg, Timeout)
            Exit Sub
        End Try

        Try
            If lngReadLength > 0 Then
                oStream = CType(asyncResult.AsyncState, IO.MemoryStream)
                If oStream Is Nothing Then
                    ' either suspect object is created
                    ' or AsyncState property of asyncResult is not what we provided
                    ' when calling one of Begin* methods.
                    Throw New Exception("didn't get stream back")
                End If

                If Not String.IsNullOrEmpty(mstrSaveMsgToFile) Then
                    Try
                        Dim fs As New IO.FileStream(Me.mstrSaveMsgToFile, IO.FileMode.Create)
                        Try
                            oStream.WriteTo(fs)
                        Catch ex2 As Exception
                            RaiseEvent EUnexpectedError(Pop3State.Downloading, "Save message to file error: " & ex2.Message)
                            Throw ex2
                        Finally
                            fs.Close()
                        End Try
                    Catch ex2 As Exception
                        RaiseEvent EUnexpectedError(Pop3State.Downloading, "Save message to file error/2: " & ex2.Message)
                        Throw ex2
                    End Try
                End If

                oStream.Position = 0

                Me.moMailMsg = New MailMessage
                Me.SetOptions4MailMsg(Me.moMailMsg, False)
                ' To bypass problem due to not-MIME compliant use of the
                ' MIME headers
                Me.moMailMsg.Options = Me.moMailMsg.Options Or MimeOptions.IgnoreInvalidBoundaries
                Try
                    Try
                        ' If the loading of the mailmessage fails, it's because
                        ' there is a mistake in it (ex.: MIME-Version header appears
                        ' after Cont-Tr-Enc header really happen on the field. 
                        ' So, load it again with some "break down" options
                        moMailMsg.Load(oStream)
                    Catch ex As Exception
                        Me.MailMsgLoadErrEvent(Me.moMailMsg, ex.Message)
                        ' Reset stream position
                        oStream.Position = 0
                        moMailMsg.Load(oStream)
                    End Try
                Finally
                    oStream.Close()
                End Try

                RaiseEvent EGetMsgDone(True, String.Empty, False)
            Else
                RaiseEvent EGetMsgDone(False, _
                    "Failed to retrieve message (0 bytes)", False)
            End If
        Catch ex As Exception
            Me.moMailMsg = Nothing
            RaiseEvent EUnexpectedError(Pop3State.Downloading, "GetMsgDone2: " & ex.Message)
            RaiseEvent EGetMsgDone(False, ex.Message, False)
        End Try
    End Sub
#End Region    ' Incoming message

#Region "Functions for the PmgIncoming module"
    ''' <summary>
    ''' Saves the incoming message to a file.
    ''' </summary>
    ''' <param name="strFileName">Filename</param>
    Public Sub M_IncSaveMsg(ByVal strFileName As String)
        moMailMsg.Save(strFileName)
    End Sub

    ''' <summary>
    ''' Adds a header to the incoming message.
    ''' </summary>
    ''' <param name="strHdrName">Header name</param>
    ''' <param name="strHdrVal">Header value</param>
    Public Sub M_IncAddHeader(ByVal strHdrName As String, ByVal strHdrVal As String)
        moMailMsg.Headers.Add(strHdrName, strHdrVal)
    End Sub

    ''' <summary>
    ''' Fired when a MIME problem is encountered when loading a mailmessage.
    ''' Error messages are sent to the user and the loading is resumed, without
    ''' MIME parsing.
    ''' </summary>
    ''' <param name="mailMsg">The failed message.</param>
    ''' <param name="strExeptionMessage">The message associated to the
    ''' exception raised by the failed loading.</param>
    Private Sub MailMsgLoadErrEvent(ByVal mailMsg As MailMessage, ByVal strExeptionMessage As String)
        mailMsg.Options = mailMsg.Options Or MimeOptions.DoNotParseMimeTree Or _
                            MimeOptions.IgnoreLeadingFromLine Or _
                            MimeOptions.IgnoreOffsetOnFolding Or _
                            MimeOptions.IgnoreSuspectedFolding Or _
                            MimeOptions.IgnoreUnknownEncodings
        RaiseEvent EUnexpectedError(Pop3State.No_ErrorRetry, String.Format("Problem with MIME structure. MIME parsing will now be disabled ({0}).", strExeptionMessage))
    End Sub

    ''' <summary>
    ''' Reads a message from a file.
    ''' </summary>
    ''' <param name="fIntoHdrs">Into Headers (true) or into body (false)</param>
    ''' <param name="strFile">The file to read from.</param>
    Public Sub M_IncReadMsg(ByVal fIntoHdrs As Boolean, ByVal strFile As String)
        Dim oMsg As MailMessage
        If fIntoHdrs Then
            Me.momailMsgHeaders = Nothing
            Me.momailMsgHeaders = New MailMessage
            oMsg = Me.momailMsgHeaders
        Else
            Me.moMailMsg = Nothing
            Me.moMailMsg = New MailMessage
            oMsg = Me.moMailMsg
        End If
        Me.SetOptions4MailMsg(oMsg, False)
        Try
            oMsg.Load(strFile)
        Catch ex As Exception
            Me.MailMsgLoadErrEvent(oMsg, ex.Message)
            oMsg.Load(strFile)
        End Try
    End Sub
    Public Sub M_GetAddressingHeaders(ByVal fFromHdr As Boolean, ByVal fUseResentToHeader As Boolean, _
                                          ByRef strToPrefix As String, ByRef strTo As String, _
                                          ByRef strCcPrefix As String, ByRef strCc As String)
        Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
        strToPrefix = String.Empty : strCcPrefix = String.Empty : strTo = String.Empty : strCc = String.Empty

        Dim strRecTo As String, strRecCc As String
        If fUseResentToHeader Then
            strRecTo = Me.PIncMsgHeaderValue(fFromHdr, "Resent-to")
            strRecCc = Me.PIncMsgHeaderValue(fFromHdr, "Resent-cc")
        Else
            strRecTo = String.Empty : strRecCc = String.Empty
        End If
        If strRecTo.Length + strRecCc.Length > 0 Then
            strToPrefix = "Resent-to" : strCcPrefix = "Resent-cc" : strTo = strRecTo : strCc = strRecCc
        Else
            For Each oMA As MailAddress In oMsg.To
                strTo = strTo & Me.MailAddr2String(oMA) & ", "
            Next
            For Each oMA As MailAddress In oMsg.CC
                strCc = strCc & Me.MailAddr2String(oMA) & ", "
            Next
            If strTo.Length >= Len(", ") Then strTo = strTo.Remove(strTo.Length - 2, ", ".Length) : strToPrefix = "To"
            If strCc.Length >= Len(", ") Then strCc = strCc.Remove(strCc.Length - 2, ", ".Length) : strCcPrefix = "Cc"

            If strTo.Length + strCc.Length = 0 Then
                ' get the header "apparently-to"
                Dim strApparentlyTo As String = Me.PIncMsgHeaderValue(fFromHdr, "Apparently-To")
                If String.IsNullOrEmpty(strApparentlyTo) Then
                    strToPrefix = "To"
                Else
                    strToPrefix = "Apparently-To" : strTo = strApparentlyTo
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a particular field of the MailAddress
    ''' </summary>
    ''' <param name="mailAddr">The mail address</param>
    ''' <param name="enumField">The requested field</param>
    ''' <returns>The requested information</returns>
    Private Function GetAddressField(ByVal mailAddr As MailAddress, _
                                     ByVal enumField As MailAddressField) As String
        If mailAddr Is Nothing Then Return String.Empty
        Select Case enumField
            Case MailAddressField.Address
                Return mailAddr.Address
            Case MailAddressField.Displayname
                Return mailAddr.DisplayName
            Case MailAddressField.Host
                Return mailAddr.Host
            Case MailAddressField.User
                Return mailAddr.User
            Case MailAddressField.Complete
                Return mailAddr.ToString
        End Select
        Return String.Empty
    End Function

    Public Sub MIncMsgHeaderDeleteByIdx(ByVal fFromHdr As Boolean, ByVal intIndex As Integer)
        Dim oMsg As MailMessage = Me.WhichMessage(fFromHdr)
        If intIndex < oMsg.Headers.Count Then oMsg.Headers.RemoveAt(intIndex)
    End Sub
#End Region    ' Functions for the PmgIncoming module

#Region "Send message"
    Public Function M_SendMsg(ByVal strServer As String, ByVal intPort As Integer, _
                                 ByVal enuSSLOption As oclVBSmtpClient.SSLOption, _
                                 ByVal strLogin As String, ByVal strPassword As String, _
                                 ByVal enumAuth As oclVBSmtpClient.LannetraSmtpAuthentication, _
                                 ByVal strSender As String, ByVal strRcptTo As String, _
                                 ByVal intTimeoutSecs As Integer, _
                                 ByRef strErrMsg As String) As Boolean
        Dim oSmtpParms As New oclVBSmtpParms(strSender, strRcptTo, True)
        Dim smtpSecurity As SslMode = SslMode.None
        Dim oSmtpSettings As New SmtpSettings
        oclVBTalneFen.SmtpSettingsFromSslOption(enuSSLOption, oSmtpParms, smtpSecurity, strErrMsg, oSmtpSettings, Me.PSslAllowAllSuites, Me.PSslAllowAllVersions)
        If Not String.IsNullOrEmpty(strErrMsg) Then
            Return False
        Else
            If oSmtpParms.M_SetAuthParms(enumAuth, strLogin, strPassword) Then
                Return Me.SendMsg(strServer, intPort, intTimeoutSecs, oSmtpParms, _
                                  smtpSecurity, oSmtpSettings)
            Else
                strErrMsg = "Incomplete login parameters"
                Return False
            End If
        End If
    End Function


    Public Function M_SendMsgColl(ByVal strServer As String, ByVal intPort As Integer, _
                             ByVal enuSSLOption As oclVBSmtpClient.SSLOption, _
                             ByVal strLogin As String, ByVal strPassword As String, _
                             ByVal enumAuth As oclVBSmtpClient.LannetraSmtpAuthentication, _
                             ByVal intTimeoutSecs As Integer, _
                             ByRef strErrMsg As String) As Boolean
        Dim oSmtpParms As New oclVBSmtpParms(String.Empty, String.Empty, False)
        Dim smtpSecurity As SslMode = SslMode.None
        Dim oSmtpSettings As New SmtpSettings
        oclVBTalneFen.SmtpSettingsFromSslOption(enuSSLOption, oSmtpParms, smtpSecurity, strErrMsg, oSmtpSettings, Me.PSslAllowAllSuites, Me.PSslAllowAllVersions)
        If Not String.IsNullOrEmpty(strErrMsg) Then
            Return False
        Else
            If oSmtpParms.M_SetAuthParms(enumAuth, strLogin, strPassword) Then
                Dim fOK As Boolean = Me.SendMsg(strServer, intPort, intTimeoutSecs, oSmtpParms, _
                                  smtpSecurity, oSmtpSettings)
                strErrMsg = oSmtpParms.PServerResponse
                Return fOK
            Else
                strErrMsg = "Incomplete login parameters"
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends a message.
    ''' </summary>
    ''' <param name="strServer">IP address of the SMTP server.</param>
    ''' <param name="intPort">Port of the SMTP server.</param>
    ''' <param name="intTimeoutsecs">Timeout in seconds.</param>
    ''' <param name="oSmtpParms">Filled with the error message (if any).</param>
    ''' <param name="smtpSecurity"></param>
    ''' <param name="oSmtpSettings"></param>
    ''' <returns>True if successfull</returns>
    Private Function SendMsg(ByVal strServer As String, ByVal intPort As Integer, _
                               ByVal intTimeoutsecs As Integer, ByVal oSmtpParms As oclVBSmtpParms, _
                               ByVal smtpSecurity As SslMode, ByVal oSmtpSettings As SmtpSettings) As Boolean
        Try
            moSmtp = New Rebex.Net.Smtp
            moSmtp.Settings = oSmtpSettings
            Select Case Me.menumSmtpTraceoption
                Case TraceOption.ToFileHexencode
                    If Not String.IsNullOrEmpty(mstrSmtpTraceFile) Then
                        moSmtp.LogWriter = New FileLogWriter(mstrSmtpTraceFile, LogLevel.Verbose)
                    End If
                Case TraceOption.ToFileCleartext
                    If Not String.IsNullOrEmpty(mstrSmtpTraceFile) Then
                        moSmtp.LogWriter = New oclVBLannetraLogwriterClear(mstrSmtpTraceFile, False)
                    End If
                Case TraceOption.ToEvent
                    If moLogWriterEvent Is Nothing Then
                        moLogWriterEvent = New oclVBLannetraLogwriterEvent
                    End If
                    moSmtp.LogWriter = Me.moLogWriterEvent
                Case TraceOption.None
            End Select
            Me.mstrSmtpSSLConnectionInfo = String.Empty

            moSmtp.Settings.AllowNullSender = True
            moSmtp.Settings.SendWithNoBuffer = True
            moSmtp.Timeout = intTimeoutsecs * 1000
            ' Disable RCPT TO pipelining extension (doesn't work with PMG because
            ' multiple recpt to commands occur in the same message, one reject will cause all
            ' messages to be returned with error
            moSmtp.EnabledExtensions = moSmtp.EnabledExtensions And Not SmtpExtensions.Pipelining
            moSmtp.EnabledExtensions = moSmtp.EnabledExtensions And Not SmtpExtensions.DeliverBy

            Legacy.SmtpExtensions.BeginConnect(moSmtp, strServer, intPort, smtpSecurity, AddressOf AsyncSmtpBeginConnectDone, oSmtpParms)
            Return True
        Catch ex As Exception
            oSmtpParms.PServerResponse = SmtpExceptionErrMsg(ex, "Connect/Sync", oSmtpParms)
            Return False
        End Try
    End Function
    Private Sub AsyncSmtpBeginConnectDone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        Try
            oSmtpParms.PWelcome = Legacy.SmtpExtensions.EndConnect(moSmtp, asyncResult)
            oSmtpParms.PServerResponse = oSmtpParms.PWelcome

            If Not String.IsNullOrEmpty(oSmtpParms.PstrSslCertCheckResult) Then
                RaiseEvent ETrace(String.Format("*** {0}" & vbNewLine, oSmtpParms.PstrSslCertCheckResult))
            End If

            Try
                If Not Me.moSmtp.TlsSocket Is Nothing AndAlso Not Me.moSmtp.TlsSocket.Cipher Is Nothing Then
                    Me.mstrSmtpSSLConnectionInfo = Me.moSmtp.TlsSocket.Cipher.ToString
                End If
            Catch ex As Exception
                Me.mstrSmtpSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
            End Try

            Try
                If oSmtpParms.P_fDoLogin Then
                    Legacy.SmtpExtensions.BeginLogin(moSmtp, oSmtpParms.PstrLogin, oSmtpParms.PstrPwd, oSmtpParms.PenumSmtpAuth, AddressOf AsyncSmtpLogindone, oSmtpParms)
                Else
                    Me.SmtpLoginDone(oSmtpParms, Nothing)
                End If
            Catch ex As Exception
                Dim strErrMsg As String = Me.SmtpExceptionErrMsg(ex, "Login/Sync", oSmtpParms)
                Dim intI As Integer
                For intI = 0 To Me.mcollMsgs.Count - 1
                    Dim ofakeMsg As CMsg2Send = Me.mcollMsgs(intI)
                    RaiseEvent ESendMsgDone(False, intI, strErrMsg)
                Next
                RaiseEvent ESendMsgsDone(False, 0, strErrMsg)
            End Try
        Catch ex As Exception
            Dim bTimeout As Boolean = False
            RaiseEvent ESendMsgsDone(False, 0, oclVBSmtpClient.SmtpExceptionErrMsg(ex, "Connect to internal SMTP server", String.Empty, bTimeout))
        End Try
    End Sub
    Private Sub AsyncSmtpLogindone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        Try
            Legacy.SmtpExtensions.EndLogin(moSmtp, asyncResult)
            Me.SmtpLoginDone(oSmtpParms, Nothing)
        Catch ex As Exception
            Me.SmtpLoginDone(oSmtpParms, ex)
        End Try
    End Sub
    Private Sub SmtpLoginDone(ByVal oSmtpParms As oclVBSmtpParms, ByVal ex As Exception)
        If ex Is Nothing Then
            If oSmtpParms.PSendReceivedMsg Then
                Me.SendReceivedMsg(oSmtpParms)
                Return
            Else
                Me.SendNextMsg(oSmtpParms, False)
                Return
            End If
        Else
            Dim strErrMsg As String = Me.SmtpExceptionErrMsg(ex, "Connect/LoginDone", oSmtpParms)
            Dim intI As Integer
            For intI = 0 To Me.mcollMsgs.Count - 1
                Dim ofakeMsg As CMsg2Send = Me.mcollMsgs(intI)
                RaiseEvent ESendMsgDone(False, intI, strErrMsg)
            Next
            ' Return a generic message
            RaiseEvent ESendMsgsDone(False, 0, strErrMsg)
        End If
    End Sub
    Private Sub SendReceivedMsg(ByVal oSmtpParms As oclVBSmtpParms)
        Try
            Legacy.SmtpExtensions.BeginSend(moSmtp, moMailMsg, oSmtpParms.PSenderOrNull, oSmtpParms.PRcptTo, AddressOf AsyncBeginSendDone, oSmtpParms)
        Catch ex As Exception
            RaiseEvent ESendMsgDone(False, -1, Me.SmtpExceptionErrMsg(ex, "SendMsg/Sync", oSmtpParms))
            ' Rebex says that the SMTP connection is not open in case of
            ' mistakes by rejected recipients so, force disconnection.
            oSmtpParms.PResult = False : oSmtpParms.PServerResponse = ex.Message
            Try
                Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
            Catch ex2 As Exception
                RaiseEvent ESendMsgsDone(False, 0, Me.SmtpExceptionErrMsg(ex2, "Disconnect Send/Sync", oSmtpParms))
            End Try
        End Try
    End Sub
    Private Sub SendNextMsg(ByVal oSmtpParms As oclVBSmtpParms, ByVal fRetry As Boolean)
        If Not fRetry Then
            oSmtpParms.PCurrentMsgIndex += 1
            oSmtpParms.PUseMailFrom = True
        End If
        If oSmtpParms.PCurrentMsgIndex = Me.mcollMsgs.Count Then
            ' When all the messages are sent, disconnect
            Me.SmtpDisconnect(oSmtpParms)
            Return
        End If

        Dim ofakeMsg As CMsg2Send = Me.mcollMsgs(oSmtpParms.PCurrentMsgIndex)
        oSmtpParms.PSender = ofakeMsg.PMailFrom
        ofakeMsg.PMailFrom = oSmtpParms.PSenderOrNull

        Try
            Legacy.SmtpExtensions.BeginSend(moSmtp, ofakeMsg.PMailMsg, oSmtpParms.PSenderOrNull, ofakeMsg.PSendTo, AddressOf AsyncBeginSendDone, oSmtpParms)
        Catch ex As Exception
            RaiseEvent ESendMsgDone(False, oSmtpParms.PCurrentMsgIndex, Me.SmtpExceptionErrMsg(ex, "SendNext/Sync", oSmtpParms))
            Try
                Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
            Catch ex2 As Exception
                RaiseEvent ESendMsgsDone(False, 0, Me.SmtpExceptionErrMsg(ex2, "Disconnect SendNext/Sync", oSmtpParms))
            End Try
        End Try
    End Sub



    Private Function CheckIfErrorInMailFrom(ByVal ex As Exception) As Boolean
        If TypeOf (ex) Is SmtpException AndAlso _
            CType(ex, SmtpException).Status = SmtpExceptionStatus.ProtocolError AndAlso _
            mstrLastSmtpCommand.StartsWith("mail from:", StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub AsyncBeginSendDone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        Dim fRepeatMailFrom As Boolean = False
        Try
            Legacy.SmtpExtensions.EndSend(moSmtp, asyncResult)
            oSmtpParms.PTotalSent += 1
            ' Send OK -> inform the caller that a message has been sent
            RaiseEvent ESendMsgDone(True, oSmtpParms.PCurrentMsgIndex, String.Empty)
        Catch ex As Exception
            oSmtpParms.PServerResponse = SmtpErrExceptionMsgRaw(ex)
            Dim strCommandLastSmtpCommand As String = String.Empty
            If Me.CheckIfErrorInMailFrom(ex) AndAlso oSmtpParms.PUseMailFrom Then
                Dim fTryWithEmpty As Boolean = False
                RaiseEvent ESMTPRejectedMailFrom(oSmtpParms.PSender, ex.Message, fTryWithEmpty)
                If fTryWithEmpty Then
                    oSmtpParms.PUseMailFrom = False : fRepeatMailFrom = True
                End If
            End If

            If ex.Message.IndexOf("message part uses a content-transfer-encoding", StringComparison.InvariantCultureIgnoreCase) >= _
                0 And Not Me.moSmtp.Settings.SkipContentTransferEncodingCheck Then
                ' Why? because it's not clear any more what the real sender is when
                ' using an empty MAIL FROM to send an error message in case a recipient is rejected on RCPT TO command
                ' (otherwise there would be a non-empty MAIL FROM as sender of the error-message)
                oSmtpParms.PUseMailFrom = False : fRepeatMailFrom = True
                RaiseEvent EUnexpectedError(Pop3State.No_ErrorRetry, String.Format( _
                    "Problem with message content-transfer-encoding. " & _
                    "Message will be handled with transfer-encoding-check disabled."))
                Me.moSmtp.Settings.SkipContentTransferEncodingCheck = True
            End If

            If Not fRepeatMailFrom Then
                oSmtpParms.PResult = False
                Dim strErrMsg As String = Me.SmtpExceptionErrMsg(ex, "Send", oSmtpParms)
                '  Inform the caller
                RaiseEvent ESendMsgDone(False, oSmtpParms.PCurrentMsgIndex, strErrMsg)
            End If
        End Try

        ' When error on MAIL FROM command, the server accepts to send the next MAIL FROM
        ' command, so go on!
        If oSmtpParms.PResult Then
            If oSmtpParms.PSendReceivedMsg Then
                If fRepeatMailFrom Then
                    Me.SendReceivedMsg(oSmtpParms)
                Else
                    Me.SmtpDisconnect(oSmtpParms)
                End If
            Else
                Me.SendNextMsg(oSmtpParms, fRepeatMailFrom)
                Return
            End If
        Else
            Me.SmtpDisconnect(oSmtpParms)
        End If
    End Sub


    Private Sub SmtpDisconnect(ByVal oSmtpParms As oclVBSmtpParms)
        Try
            Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
        Catch ex As Exception
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, Me.SmtpExceptionErrMsg(ex, "Disconnect/Sync", oSmtpParms))
        End Try
    End Sub
    ''' <summary>
    ''' Called by the Send...Done pattern when the sending is finished or
    ''' when an error occured.
    ''' </summary>
    ''' <param name="asyncResult">Not Nothing</param>
    Private Sub AsyncSmtpBeginDisconnectDone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As oclVBSmtpParms = CType(asyncResult.AsyncState, oclVBSmtpParms)
        Try
            Legacy.SmtpExtensions.EndDisconnect(moSmtp, asyncResult)
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, oSmtpParms.PServerResponse)
        Catch ex As Exception
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, Me.SmtpExceptionErrMsg(ex, "Disconnect", oSmtpParms))
        End Try
    End Sub
#End Region    ' Send message

#Region "Collection of messages (SMTP send)"
    ''' <summary>Clears the collection of the messages to send.</summary>
    Public Sub M_MsgClear()
        If mcollMsgs Is Nothing Then
            mcollMsgs = New System.Collections.Generic.List(Of CMsg2Send)
            Return
        End If
        If Me.mcollMsgs.Count > 0 Then
            For Each oMsg As CMsg2Send In Me.mcollMsgs
                oMsg.PMailMsg = Nothing
                oMsg.PSendTo = Nothing
                oMsg.PMailFrom = Nothing
            Next
        End If
        mcollMsgs.Clear()
    End Sub
    ''' <summary>
    ''' Adds a message to the collection of local messages
    ''' (for a subsequent SMTP send).
    ''' </summary>
    ''' <param name="strMailFrom">From field for the SMTP server.</param>
    ''' <param name="strSendTo">Recipient of the message.</param>
    Public Function M_MsgAdd(ByVal strMailFrom As String, ByVal strSendTo As String) As Integer
        If mcollMsgs Is Nothing Then mcollMsgs = New System.Collections.Generic.List(Of CMsg2Send)

        Dim ofakeMsg As New CMsg2Send
        ofakeMsg.PMailMsg = New MailMessage

        ofakeMsg.PMailFrom = strMailFrom
        ofakeMsg.PSendTo = strSendTo
        mcollMsgs.Add(ofakeMsg)
        Return mcollMsgs.Count - 1
    End Function
    ''' <summary>
    ''' Removes the message at the provided index.
    ''' </summary>
    ''' <param name="idx">Starts at 0.</param>
    ''' <remarks></remarks>
    Public Sub M_MsgRemove(ByVal idx As Integer)
        mcollMsgs.Item(idx).PMailMsg = Nothing
        mcollMsgs.Item(idx).PMailFrom = Nothing
        mcollMsgs.Item(idx).PSendTo = Nothing
        mcollMsgs.Remove(mcollMsgs.Item(idx))
    End Sub


    ''' <summary>
    ''' Adds a header to a message in the collection of messages to send.
    ''' </summary>
    ''' <param name="idx">Out message to add the Header to (starts at 0).</param>
    ''' <param name="strHdrName">Name of the header.</param>
    ''' <param name="strHdrVal">Value of the header.</param>
    ''' <param name="fAtBeginning">If True, the header is inserted at the beginning.</param>
    Public Sub M_MsgAddHeader(ByVal idx As Integer, ByVal strHdrName As String, _
                              ByVal strHdrVal As String, Optional ByVal fAtBeginning As Boolean = False)
        Dim ofakeMsg As CMsg2Send = Me.mcollMsgs.Item(idx)
        If fAtBeginning Then
            ofakeMsg.PMailMsg.Headers.Insert(0, strHdrName, strHdrVal)
        Else
            ofakeMsg.PMailMsg.Headers.Add(strHdrName, strHdrVal)
        End If
    End Sub
    ''' <summary>
    ''' Gets back info about a header of a message.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="strHdrName">Name of the header</param>
    ''' <returns>The value of the header; empty string if
    ''' the header was not found.</returns>
    Public Function M_MsgGetHeader(ByVal idx As Integer, ByVal strHdrName As String) As String
        Dim ofakeMsg As CMsg2Send = Me.mcollMsgs.Item(idx)
        Try
            Return ofakeMsg.PMailMsg.Headers.Item(strHdrName).Raw
        Catch ex As Exception
            ' OK: returns String.Empty
            Return String.Empty
        End Try
    End Function
    Public Function M_MsgGetRcptTo(ByVal idx As Integer) As String
        Return Me.mcollMsgs.Item(idx).PSendTo
    End Function
    Public Function M_MsgGetMailFrom(ByVal idx As Integer) As String
        Return Me.mcollMsgs.Item(idx).PMailFrom
    End Function
    Public Function M_MsgGetSubject(ByVal idx As Integer) As String
        Dim ofakeMsg As CMsg2Send = Me.mcollMsgs.Item(idx)
        Return Me.CleanSubject(Me.MessageSubjectSafe(ofakeMsg.PMailMsg))
    End Function

    ''' <summary>
    ''' Removes a header of a message in the collection of outgoing messages.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="strHdrName">Name of the header</param>
    ''' <returns>True if the header was found.</returns>
    Public Function M_MsgRemoveHeader(ByVal idx As Integer, ByVal strHdrName As String) As Boolean
        Try
            Return Me.mcollMsgs.Item(idx).PMailMsg.Headers.Remove(strHdrName) > 0
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the From field of a message in the
    ''' collection of out messages.
    ''' </summary>
    ''' <param name="idx">Index in the collection</param>
    ''' <param name="strMailFrom">From field</param>
    Public Sub M_MsgSetFrom(ByVal idx As Integer, ByVal strMailFrom As String)
        Me.mcollMsgs.Item(idx).PMailMsg.From.Add(strMailFrom)
    End Sub
    ''' <summary>
    ''' Sets a To value in the collection of messages.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="strTo">The recipient of the message.</param>
    Public Sub M_MsgSetTo(ByVal idx As Integer, ByVal strTo As String)
        Me.mcollMsgs.Item(idx).PMailMsg.To.Add(strTo)
    End Sub
    ''' <summary>
    ''' Transfers the address header.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="fFromHdr"></param>
    Public Sub M_MsgTransferAddrHdrs(ByVal idx As Integer, ByVal fFromHdr As Boolean)
        If fFromHdr Then
            Me.mcollMsgs.Item(idx).PMailMsg.To = Me.momailMsgHeaders.To
            Me.mcollMsgs.Item(idx).PMailMsg.CC = Me.momailMsgHeaders.CC
        Else
            Me.mcollMsgs.Item(idx).PMailMsg.To = Me.moMailMsg.To
            Me.mcollMsgs.Item(idx).PMailMsg.CC = Me.moMailMsg.CC
        End If
    End Sub

    ''' <summary>
    ''' Sets the Subject of a message in the collection of messages.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="strSubject">The new subject.</param>
    Public Sub M_MsgSetSubject(ByVal idx As Integer, ByVal strSubject As String)
        Dim ofakeMsg As CMsg2Send = Me.mcollMsgs.Item(idx)
        Try
            ofakeMsg.PMailMsg.Subject = strSubject
        Catch ex As Exception
            ofakeMsg.PMailMsg.Subject = Me.CleanSubject(strSubject)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the body of a message.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection.</param>
    ''' <param name="strBody">The new body</param>
    Public Sub M_MsgSetBody(ByVal idx As Integer, ByVal strBody As String)
        Me.mcollMsgs.Item(idx).PMailMsg.BodyText = strBody
    End Sub

    ''' <summary>
    ''' Sets the html part of the message.
    ''' </summary>
    ''' <param name="idx">Index of the message whose body is modified.</param>
    ''' <param name="strBody">Html body</param>
    Public Sub M_MsgSetHtml(ByVal idx As Integer, ByVal strBody As String)
        Me.mcollMsgs.Item(idx).PMailMsg.BodyHtml = strBody
    End Sub

    ''' <summary>
    ''' Saves a message of the collection to a file.
    ''' </summary>
    ''' <param name="idx">Index of the message to be saved.</param>
    ''' <param name="strFileName">Local filename to save the message to.</param>
    Public Sub M_MsgSaveMsg(ByVal idx As Integer, ByVal strFileName As String)
        mcollMsgs.Item(idx).PMailMsg.Save(strFileName)
    End Sub
    ''' <summary>Gets back the string value of the message body.</summary>
    ''' <param name="idx">Position of the message in the collection.</param>
    ''' <returns>The string value of the message body or an error message.</returns>
    ''' <remarks></remarks>
    Public Function M_MsgGetBody(ByVal idx As Integer) As String
        Try
            If mcollMsgs.Item(idx).PMailMsg.HasBodyText Then
                Return mcollMsgs.Item(idx).PMailMsg.BodyText
            Else
                Return "** message body not found **"
            End If
        Catch ex As Exception
            Return String.Format("** message body not found: {0}**", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the original (received) message as an attachment.
    ''' </summary>
    ''' <param name="idx">Index of the message in the collection</param>
    Public Sub M_MsgAddOrigMsgAsAttachment(ByVal idx As Integer)
        Dim oAtt As New Attachment(Me.moMailMsg)
        mcollMsgs.Item(idx).PMailMsg.Attachments.Add(oAtt)
    End Sub
    ''' <summary>
    ''' Copies (the reference of) the original received msg ("moMailMsg") to the message,
    ''' given by its index, in the collection of messages.
    ''' </summary>
    ''' <param name="idx">Index in the collection.</param>
    ''' <param name="fMakeClone">In fact, in dot net a clone is made with a MemoryStream.</param>
    ''' <remarks></remarks>
    Public Sub M_MsgAddOrigMsg(ByVal idx As Integer, ByVal fMakeClone As Boolean)
        mcollMsgs.Item(idx).PMailMsg = Nothing
        If fMakeClone Then
            mcollMsgs.Item(idx).PMailMsg = New MailMessage
            mcollMsgs.Item(idx).PMailMsg.Options = moMailMsg.Options Or MimeOptions.DoNotParseMimeTree
            Dim oMem As New System.IO.MemoryStream
            moMailMsg.Save(oMem)
            oMem.Position = 0
            Try
                mcollMsgs.Item(idx).PMailMsg.Load(oMem)
            Catch ex As Exception
                MailMsgLoadErrEvent(mcollMsgs.Item(idx).PMailMsg, ex.Message)
                oMem.Position = 0
                mcollMsgs.Item(idx).PMailMsg.Load(oMem)
            End Try
            oMem.Close()
        Else
            mcollMsgs.Item(idx).PMailMsg = Me.moMailMsg
        End If
    End Sub
#End Region    ' Collection of messages (SMTP send)

#Region "Properties for PMAILTEST"
    Public ReadOnly Property PMsgsCount() As Integer
        Get
            If Me.mcollMsgs Is Nothing Then
                Return 0
            Else
                Return Me.mcollMsgs.Count
            End If
        End Get
    End Property
    Public ReadOnly Property PPop3TraceFileWriteErr() As String
        Get
            If Not moPop3 Is Nothing AndAlso TypeOf (moPop3.LogWriter) Is oclVBLannetraLogwriterClear Then
                Return (CType(moPop3.LogWriter, oclVBLannetraLogwriterClear)).P_strErrMsg
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property PSmtpTraceFileWriteErr() As String
        Get
            If Not Me.moSmtp Is Nothing AndAlso TypeOf (moSmtp.LogWriter) Is oclVBLannetraLogwriterClear Then
                Return (CType(moSmtp.LogWriter, oclVBLannetraLogwriterClear)).P_strErrMsg
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region  ' Properties for PMAILTST
#End Region    ' Incoming message

#Region "Helper classes"
    ''' <summary>
    ''' Certificate verifier that records the validation result
    ''' and accepts the certificate.
    ''' </summary>
    Private Class CCertVerif
        Implements ICertificateVerifier

        Private moPop3ServerParms As CPmgPop3ServerParms

        Public Sub New(ByVal oPop3ServerParms As CPmgPop3ServerParms)
            moPop3ServerParms = oPop3ServerParms
        End Sub

        Public Function Verify(ByVal socket As TlsSocket, ByVal commonName As String, ByVal certificateChain As CertificateChain) As TlsCertificateAcceptance Implements ICertificateVerifier.Verify
            Dim res As ValidationResult = certificateChain.Validate(commonName, ValidationOptions.None)
            Dim enumAcceptance As TlsCertificateAcceptance
            If res.Valid Then
                Return TlsCertificateAcceptance.Accept
            Else
                moPop3ServerParms.PstrSslCertCheckResult = oclVBLannetraCertVerifAnalyzeResult.Analyze(res, enumAcceptance, socket)
                Return TlsCertificateAcceptance.Accept
            End If
        End Function
    End Class

    Private Class CPmgPop3ServerParms
        Public PstrSslCertCheckResult As String = String.Empty
    End Class

    Private Class CMsg2Send
        Public PMailMsg As MailMessage
        Public PSendTo As String
        Public PMailFrom As String
    End Class

    ''' <summary>
    ''' Log writer that collects the response of the CAPA command.
    ''' </summary>
    Friend Class CPmgParseCapa
        Implements ILogWriter

        Public Const CAPAPARM_LoginDelay As String = "LOGIN-DELAY"

        Private mstrResponse As String = String.Empty
        Private mfHadCapa As Boolean = False
        Private mfHadOK As Boolean = False

        Public Property Level() As LogLevel Implements ILogWriter.Level
            Get
            End Get
            Set(ByVal value As LogLevel)
            End Set
        End Property

        Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements ILogWriter.Write
        End Sub

        Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements ILogWriter.Write
            If String.Compare(area, "info", True) = 0 Then
                Dim strData As String = Encoding.ASCII.GetString(buffer, offset, length)
                If Not String.IsNullOrEmpty(strData) Then
                    If mfHadCapa Then
                        mfHadOK = mfHadOK OrElse strData.StartsWith("+ok", StringComparison.InvariantCultureIgnoreCase)
                        If mfHadOK Then
                            mstrResponse &= Encoding.ASCII.GetString(buffer, offset, length)
                        End If
                    End If
                    mfHadCapa = mfHadCapa OrElse strData.StartsWith("capa", StringComparison.InvariantCultureIgnoreCase)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Looks for a capability in the CAPA response and returns its last value.
        ''' </summary>
        ''' <param name="strParmName">Name of the capability</param>
        ''' <param name="strValue">Receives the value</param>
        ''' <returns>True if the capability was found</returns>
        Public Function P_GetValue(ByVal strParmName As String, ByRef strValue As String) As Boolean
            For Each strLine As String In mstrResponse.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If strLine.StartsWith(strParmName, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim aParts() As String = strLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    strValue = aParts(aParts.Length - 1)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
#End Region    ' Helper classes
End Class   ' CPop3AccountRebex
