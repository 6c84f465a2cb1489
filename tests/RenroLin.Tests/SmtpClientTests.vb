Imports System.IO
Imports RenroLin
Imports Xunit

''' <summary>
''' Sending: oclVBSmtpClient as oclRebexSync drives it (M_Connect, M_Send of a queued file, M_Disconnect), and
''' oclVBPop3AccountRebex's message collection as the session log (oclLogMsg) is sent.
''' </summary>
Public Class SmtpClientTests
    Inherits CDoneWaiter

    ''' <summary>
    ''' Connects, sends one queued file to two recipients and disconnects, awaiting each step, then
    ''' returns the client so tests can read its per-recipient results.
    ''' </summary>
    Private Function SendToTwo(ByVal oServer As CTinySmtpServer) As oclVBSmtpClient
        Dim oCli As New oclVBSmtpClient()
        ' EConnectDone's extra method argument is dropped so one Done handles all three events.
        AddHandler oCli.EConnectDone, Sub(f, strMethod, s) Done(f, s)
        AddHandler oCli.ESendMsgDone, AddressOf Done
        AddHandler oCli.EDisconnectDone, AddressOf Done
        Dim strErr As String = String.Empty
        Assert.True(oCli.M_Connect("client.test", "127.0.0.1", oServer.PPort, oclVBSmtpClient.SSLOption.NoSSL, "", "", oclVBSmtpClient.LannetraSmtpAuthentication.None, 10, strErr), strErr)
        Assert.True(WaitDone(), mstrMsg)
        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllText(strFile, "From: <sender@example.org>" & vbCrLf & "Subject: test" & vbCrLf & vbCrLf & "Hello two" & vbCrLf)
        ' The DSN setting handed to M_Send starts at 0 here.
        Dim shDsn As Short = 0
        Assert.True(oCli.M_Send(strFile, "<sender@example.org>", New String() {"<a@example.org>", "<b@example.org>"}, 30, shDsn, strErr), strErr)
        Assert.True(WaitDone(), mstrMsg)
        Assert.False(oCli.PESMTP_DSN) 'the test server announces no DSN
        Assert.True(oCli.M_Disconnect(strErr), strErr)
        ' The disconnect result is awaited but not checked; only the send is under test.
        WaitDone()
        File.Delete(strFile)
        Return oCli
    End Function

    <Fact>
    Public Sub SendsOneMessageToTwoRecipients()
        Using oServer As New CTinySmtpServer(Nothing)
            SendToTwo(oServer)
            ' Checked against the raw lines the server recorded: envelope commands and the body
            ' line.
            Assert.Contains("MAIL FROM:<sender@example.org>", oServer.PLines)
            Assert.Contains("RCPT TO:<a@example.org>", oServer.PLines)
            Assert.Contains("RCPT TO:<b@example.org>", oServer.PLines)
            Assert.Contains("Hello two", oServer.PLines)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsTheRecipientTheServerRefuses()
        Using oServer As New CTinySmtpServer("b@example.org")
            Dim oCli As oclVBSmtpClient = SendToTwo(oServer)
            ' Results follow the recipient order: "" for the accepted a, the server's 550 reply
            ' for b, and only a remains in the valid list.
            Assert.True(oCli.PHasInvalidRecips)
            Assert.Equal("a@example.org", oCli.PstrValidRecipients)
            Assert.Equal("", oCli.ParrRctpToResults(0))
            Assert.Equal("550 5.1.1 no such user", oCli.ParrRctpToResults(1))
        End Using
    End Sub

    <Fact>
    Public Sub SendsABuiltMessageToTwoRecipients()
        Using oServer As New CTinySmtpServer(Nothing)
            Dim oPop3 As New oclVBPop3AccountRebex()
            AddHandler oPop3.ESendMsgsDone, Sub(f, intSent, s) Done(f, s)
            ' M_MsgAdd takes the envelope sender and recipients and returns the index the setters
            ' below use.
            Dim intIdx As Integer = oPop3.M_MsgAdd("<>", "a@example.org, b@example.org")
            oPop3.M_MsgSetFrom(intIdx, "log@example.org")
            oPop3.M_MsgSetTo(intIdx, "a@example.org, b@example.org")
            oPop3.M_MsgSetSubject(intIdx, "Session log")
            oPop3.M_MsgSetBody(intIdx, "Log text")
            Dim strErr As String = String.Empty
            Assert.True(oPop3.M_SendMsgColl("127.0.0.1", oServer.PPort, oclVBSmtpClient.SSLOption.NoSSL, "", "", oclVBSmtpClient.LannetraSmtpAuthentication.None, 10, strErr), strErr)
            Assert.True(WaitDone(), mstrMsg)
            ' The envelope sender is the "<>" given to M_MsgAdd, not the From header set by
            ' M_MsgSetFrom.
            Assert.Contains("MAIL FROM:<>", oServer.PLines)
            Assert.Contains("RCPT TO:<a@example.org>", oServer.PLines)
            Assert.Contains("RCPT TO:<b@example.org>", oServer.PLines)
            Assert.Contains("Subject: Session log", oServer.PLines)
            Assert.Contains("Log text", oServer.PLines)
        End Using
    End Sub
End Class
