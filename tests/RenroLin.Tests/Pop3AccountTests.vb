Imports System.IO
Imports RenroLin
Imports Xunit

''' <summary>oclVBPop3AccountRebex in the order the service's download task calls it.</summary>
Public Class Pop3AccountTests
    Inherits CDoneWaiter

    Private Const MSG_1 As String = "From: <x@example.org>" & vbCrLf & "Subject: first" & vbCrLf & vbCrLf & "Body one" & vbCrLf
    Private Const MSG_2 As String = "From: <y@example.org>" & vbCrLf & "Subject: second" & vbCrLf & vbCrLf & "Body two" & vbCrLf

    ''' <summary>
    ''' Every completion event is routed to Done before connecting, so none can fire unseen; the
    ''' fTimeout argument is dropped. The assert only shows the connect was started, and the next
    ''' WaitDone gives its outcome.
    ''' </summary>
    Private Function Connect(ByVal oServer As CTinyPop3Server, ByVal strPwd As String, Optional ByVal intSecsSinceLastLogin As Integer = 0) As oclVBPop3AccountRebex
        Dim oPop3 As New oclVBPop3AccountRebex()
        AddHandler oPop3.EPop3ConnectDone, AddressOf Done
        AddHandler oPop3.EGetMsgHeadersDone, Sub(f, s, fTimeout) Done(f, s)
        AddHandler oPop3.EGetMsgDone, Sub(f, s, fTimeout) Done(f, s)
        AddHandler oPop3.EDeleteMsgDone, Sub(f, s, fTimeout) Done(f, s)
        AddHandler oPop3.EPop3DisconnectDone, AddressOf Done
        Dim strErr As String = String.Empty
        Assert.True(oPop3.M_Pop3Connect("127.0.0.1", oServer.PPort, intSecsSinceLastLogin, "user", strPwd, oclVBSmtpClient.SSLOption.NoSSL, strErr), strErr)
        Return oPop3
    End Function

    <Fact>
    Public Sub DownloadsAndDeletesTwoMessages()
        ' Two messages, so the server reports unique ids uid-1 and uid-2.
        Using oServer As New CTinyPop3Server("secret", MSG_1, MSG_2)
            Dim oPop3 As oclVBPop3AccountRebex = Connect(oServer, "secret")
            Assert.True(WaitDone(), mstrMsg)
            Assert.Equal(2, oPop3.PPop3MsgCount)
            Assert.Equal("uid-2", oPop3.PPop3MsgGuid(2))
            Dim strErr As String = String.Empty
            Dim strFile As String = Path.GetTempFileName()
            ' Headers, full message and delete for each message, with each call awaited before the
            ' next, as the download task does.
            For intMsg As Integer = 1 To 2
                Assert.True(oPop3.M_GetMsgHeaders(intMsg, strErr), strErr)
                Assert.True(WaitDone(), mstrMsg)
                Assert.Equal(If(intMsg = 1, "first", "second"), oPop3.PIncSubject(True))
                Assert.True(oPop3.M_GetMsg(intMsg, strFile, "1.0", "Mon, 1 Jan 2024 00:00:00 +0000", strErr), strErr)
                Assert.True(WaitDone(), mstrMsg)
                Assert.Equal(If(intMsg = 1, "Body one", "Body two"), oPop3.PIncBodyText.Trim())
                ' The saved file must begin with a Received line naming the server address and
                ' user.
                Assert.StartsWith("Received: from 127.0.0.1/user by ", File.ReadAllText(strFile))
                Assert.True(oPop3.M_DeleteMsg(intMsg, strErr), strErr)
                Assert.True(WaitDone(), mstrMsg)
            Next
            Assert.True(oPop3.M_Pop3Disconnect(strErr), strErr)
            Assert.True(WaitDone(), mstrMsg)
            File.Delete(strFile)
            ' Deletions must reach the server in message order, followed by QUIT.
            Assert.Equal(New String() {"DELE 1", "DELE 2", "QUIT"}, oServer.PLines.FindAll(Function(s) s.StartsWith("DELE") OrElse s = "QUIT"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsAWrongPassword()
        Using oServer As New CTinyPop3Server("secret", MSG_1)
            Connect(oServer, "wrong")
            Assert.False(WaitDone())
            ' The server's "-ERR" text arrives without its prefix, followed by the login stage and
            ' error kind.
            Assert.Equal("[AUTH] Invalid login (Login, Rbx/ProtocolError)", mstrMsg)
        End Using
    End Sub

    <Fact>
    Public Sub WaitsForTheLoginDelayTheServerAnnounces()
        Using oServer As New CTinyPop3Server("secret", MSG_1)
            ' With LOGIN-DELAY 900 and only 60 seconds since the last login, the connect fails
            ' after CAPA, before any password is sent.
            oServer.PCapa = "LOGIN-DELAY 900"
            Connect(oServer, "secret", 60)
            Assert.False(WaitDone())
            Assert.Equal("LOGIN-DELAY: login delay not yet elapsed (LOGIN-DELAY=900)", mstrMsg)
            Assert.DoesNotContain("PASS secret", oServer.PLines)
        End Using
    End Sub
End Class
