Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>Line server for one session on 127.0.0.1 with a free port; records every line it receives.</summary>
Public MustInherit Class CTinyServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 makes the system pick a free loopback port; PPort reads the real port from
    ''' LocalEndpoint once Start has run.
    ''' </summary>
    Private ReadOnly moListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Every line the client sends, in order of arrival; the server task adds under SyncLock on
    ''' this list, and tests read it after the session has ended.
    ''' </summary>
    Public ReadOnly PLines As New List(Of String)

    ''' <summary>
    ''' Start runs before the serving task, so PPort is valid and a client that connects at once is
    ''' queued even if Serve has not reached AcceptTcpClient yet.
    ''' </summary>
    Protected Sub New(ByVal strGreeting As String)
        moListener.Start()
        Task.Run(Sub() Serve(strGreeting))
    End Sub

    Public ReadOnly Property PPort() As Integer
        Get
            Return CType(moListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Reply to a line: "" for none, Nothing to send strLast and close.</summary>
    Protected MustOverride Function Answer(ByVal strLine As String, ByRef strLast As String) As String

    ''' <summary>
    ''' Serves exactly one connection: greeting, then a reply for each received line, until the
    ''' client closes (ReadLine returns Nothing) or Answer returns Nothing; leaving the Using closes
    ''' the socket.
    ''' </summary>
    Private Sub Serve(ByVal strGreeting As String)
        Using oClient As TcpClient = moListener.AcceptTcpClient()
            Dim oReader As New StreamReader(oClient.GetStream(), Encoding.ASCII)
            ' AutoFlush sends each reply at once, so the client never waits on a buffered answer;
            ' NewLine is CRLF, as SMTP and POP3 lines require.
            Dim oWriter As New StreamWriter(oClient.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            oWriter.WriteLine(strGreeting)
            Do
                Dim strLine As String = oReader.ReadLine()
                If strLine Is Nothing Then Exit Do
                SyncLock PLines
                    PLines.Add(strLine)
                End SyncLock
                Dim strLast As String = Nothing
                Dim strReply As String = Answer(strLine, strLast)
                ' Nothing marks the final reply (QUIT): strLast is written, and the loop ends so
                ' the connection closes.
                If strReply Is Nothing Then
                    oWriter.WriteLine(strLast)
                    Exit Do
                End If
                ' An empty reply sends nothing back, which is how message lines after DATA go
                ' unanswered.
                If strReply.Length > 0 Then oWriter.WriteLine(strReply)
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Stopping the listener releases the port when the test's Using block ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moListener.Stop()
    End Sub
End Class

''' <summary>SMTP server that accepts everything but the recipient strRefused (550).</summary>
Public Class CTinySmtpServer
    Inherits CTinyServer

    Private ReadOnly mstrRefused As String
    ''' <summary>
    ''' True between the DATA command and the line holding only ".".
    ''' </summary>
    Private mfData As Boolean

    Public Sub New(ByVal strRefused As String)
        MyBase.New("220 localhost test server")
        mstrRefused = strRefused
    End Sub

    Protected Overrides Function Answer(ByVal strLine As String, ByRef strLast As String) As String
        ' Inside DATA each line gets no reply; the "." line clears the flag and is answered with
        ' "250 queued", e.g. "Hello two" → "", "." → "250 queued".
        If mfData Then
            mfData = strLine <> "."
            Return If(mfData, "", "250 queued")
        End If
        ' Splitting on both space and colon gives the verb for "MAIL FROM:<x>" and "RCPT TO:<x>"
        ' as well as "EHLO name".
        Select Case strLine.Split(" "c, ":"c)(0).ToUpperInvariant()
            Case "EHLO" : Return "250 localhost"
            Case "DATA"
                mfData = True
                Return "354 end with <CRLF>.<CRLF>"
            Case "RCPT" : Return If(mstrRefused IsNot Nothing AndAlso strLine.Contains(mstrRefused), "550 5.1.1 no such user", "250 ok")
            Case "QUIT"
                strLast = "221 bye"
                Return Nothing
            ' MAIL and any other command simply get "250 ok".
            Case Else : Return "250 ok"
        End Select
    End Function
End Class

''' <summary>POP3 server with the given messages (uid-1, uid-2, ...) for any user with password strPassword.</summary>
Public Class CTinyPop3Server
    Inherits CTinyServer

    Private ReadOnly mstrPassword As String
    Private ReadOnly marrMsgs As String()
    ''' <summary>Last CAPA line, e.g. "LOGIN-DELAY 900".</summary>
    Public PCapa As String = "TOP"

    Public Sub New(ByVal strPassword As String, ByVal ParamArray arrMsgs As String())
        MyBase.New("+OK test server ready")
        mstrPassword = strPassword
        marrMsgs = arrMsgs
    End Sub

    Protected Overrides Function Answer(ByVal strLine As String, ByRef strLast As String) As String
        Dim arrParts As String() = strLine.Split(" "c)
        ' For "RETR 2" or "TOP 1 0" the numeric second token selects message n (1-based, so
        ' marrMsgs(n - 1)); otherwise strMsg is "".
        Dim strMsg As String = If(arrParts.Length > 1 AndAlso IsNumeric(arrParts(1)), marrMsgs(CInt(arrParts(1)) - 1), "")
        Select Case arrParts(0).ToUpperInvariant()
            Case "CAPA" : Return Multi("USER", "UIDL", PCapa)
            ' The second token must equal the password exactly; the user name is never checked.
            Case "PASS" : Return If(arrParts(1) = mstrPassword, "+OK logged in", "-ERR [AUTH] Invalid login")
            ' Sizes are the string lengths of the messages, e.g. two messages of 40 and 41 chars
            ' give "+OK 2 81".
            Case "STAT" : Return String.Format("+OK {0} {1}", marrMsgs.Length, marrMsgs.Sum(Function(m) m.Length))
            Case "LIST" : Return Multi(marrMsgs.Select(Function(m, i) String.Format("{0} {1}", i + 1, m.Length)).ToArray())
            ' Each listing line reads "n uid-n", so message 2 has the unique id "uid-2".
            Case "UIDL" : Return Multi(marrMsgs.Select(Function(m, i) String.Format("{0} uid-{0}", i + 1)).ToArray())
            ' Ignores the line count and returns only the header, everything before the first
            ' blank line, plus one CRLF.
            Case "TOP" : Return Multi(strMsg.Substring(0, strMsg.IndexOf(vbCrLf & vbCrLf)) & vbCrLf)
            ' Trailing whitespace is trimmed because Multi adds the CRLF that precedes the
            ' terminating ".".
            Case "RETR" : Return Multi(strMsg.TrimEnd())
            Case "QUIT"
                strLast = "+OK bye"
                Return Nothing
            Case Else : Return "+OK"
        End Select
    End Function

    ''' <summary>
    ''' Builds a multi-line answer, e.g. Multi("USER", "UIDL", "TOP") → "+OK", the three lines, then
    ''' "."; Serve's WriteLine adds the last CRLF.
    ''' </summary>
    Private Shared Function Multi(ByVal ParamArray arrLines As String()) As String
        Return "+OK" & vbCrLf & String.Join(vbCrLf, arrLines) & vbCrLf & "."
    End Function
End Class

''' <summary>Waits for the "done" events the RenroLin classes raise from their worker threads.</summary>
Public MustInherit Class CDoneWaiter
    ''' <summary>
    ''' AutoResetEvent lets each Set release exactly one WaitOne; a Done raised before the test
    ''' waits is kept, not lost.
    ''' </summary>
    Private ReadOnly mevDone As New AutoResetEvent(False)
    Protected mfOK As Boolean
    Protected mstrMsg As String

    ''' <summary>
    ''' Runs on the library's worker thread; the result fields are written before Set, so WaitDone
    ''' reads them only after the signal.
    ''' </summary>
    Protected Sub Done(ByVal fOK As Boolean, ByVal strMsg As String)
        mfOK = fOK
        mstrMsg = strMsg
        mevDone.Set()
    End Sub

    ''' <summary>Waits for the next Done and returns its fOK.</summary>
    Protected Function WaitDone() As Boolean
        ' After 15 seconds without a Done the test fails with a message instead of hanging.
        Xunit.Assert.True(mevDone.WaitOne(15000), "no completion event")
        Return mfOK
    End Function
End Class
