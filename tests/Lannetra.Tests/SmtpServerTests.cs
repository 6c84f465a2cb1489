/*
 * Each test gets a new temporary configuration folder. The outgoing settings are loaded and their
 * folders created, then an SMTP server that saves to disk is started on a free loopback port. The
 * event handler collects each received message and reports it as queued. A raw TCP client connects
 * and consumes the 220 greeting, and the tests then speak SMTP through Say. Dispose closes the
 * client, stops the server and removes the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Lannetra.Config;
using LannoLix;
using TalneFen;
using Xunit;

namespace Lannetra.Tests
{
    /// <summary>LannoLix's SMTP listener on 127.0.0.1 and a free port, spoken to in raw SMTP.</summary>
    public class SmtpServerTests : IDisposable
    {
        private readonly oclConfigFolder mDir = PmgConfigTests.Folder();
        private readonly oclOutgoing mOutgoing;
        private readonly oclSmtpServer mServer;
        private readonly List<oclQedSmtpMsg> mlistReceived = new List<oclQedSmtpMsg>();
        private readonly TcpClient mClient = new TcpClient();
        private readonly StreamReader mReader;
        private readonly StreamWriter mWriter;

        public SmtpServerTests()
        {
            bool fOk;
            List<string> listErrs;
            // The success flag and error list are not checked; only the outgoing section is used.
            mOutgoing = PmgConfigTests.Load(mDir, false, out fOk, out listErrs).POutgoing;
            // The out-queue folder must exist before the server writes messages into it.
            mOutgoing.MCheckDir();
            mServer = new oclSmtpServer(new oclSmtpClientConnectionParams(mOutgoing) { P_fSaveToDisk = true });
            // Setting fQueued to true tells the server the message was taken; the list is locked
            // because the assertions read it under the same lock.
            mServer.EMessageReceived += (oclSmtpServer s, int i, oclQedSmtpMsg oMsg, out bool fQueued) => { lock (mlistReceived) mlistReceived.Add(oMsg); fQueued = true; };

            int intPort = ServiceTests.FreePort();
            mServer.MServerStart(IPAddress.Loopback, intPort);
            mClient.Connect(IPAddress.Loopback, intPort);
            // With a 10-second receive timeout, a missing reply makes ReadLine throw instead of
            // hanging the test.
            mClient.ReceiveTimeout = 10000;
            mReader = new StreamReader(mClient.GetStream());
            mWriter = new StreamWriter(mClient.GetStream()) { NewLine = "\r\n", AutoFlush = true };
            // The greeting has to be read here so that each later reply lines up with the command
            // sent by Say.
            Assert.StartsWith("220 ", mReader.ReadLine());
        }

        public void Dispose()
        {
            mClient.Close();
            mServer.MServerStop(true);
            mDir.Dispose();
        }

        /// <summary>
        /// Sends one or more lines and returns only the 3-digit code of a single reply line, so it
        /// depends on every command getting a one-line answer.
        /// </summary>
        private string Say(string strLines)
        {
            mWriter.Write(strLines + "\r\n");
            return mReader.ReadLine().Substring(0, 3);
        }

        [Fact]
        public void MessageIsSavedToTheOutQueueAndHandedOn()
        {
            Assert.Equal("250", Say("HELO client.test"));
            Assert.Equal("250", Say("MAIL FROM:<a@firm.test> SIZE=90"));
            Assert.Equal("250", Say("RCPT TO:<x@out.test>"));
            Assert.Equal("250", Say("RCPT TO:<y@out.test>"));
            Assert.Equal("354", Say("DATA"));
            // "..dot" is a dot-stuffed line that is stored as ".dot", and the lone "." ends DATA
            // with one reply.
            Assert.Equal("250", Say("Subject: Hi\r\nX-Priority: 1 (Highest)\r\n\r\nBody\r\n..dot\r\n."));
            Assert.Equal("221", Say("QUIT"));

            oclQedSmtpMsg oMsg;
            lock (mlistReceived) oMsg = Assert.Single(mlistReceived);
            // The SIZE parameter stays part of the stored sender.
            Assert.Equal("<a@firm.test> SIZE=90", oMsg.P_MailFrom);
            Assert.Equal(new[] { "<x@out.test>", "<y@out.test>" }, oMsg.P_RcptTo);
            // From "X-Priority: 1 (Highest)" only the value 1 is kept.
            Assert.Equal("Hi|1", oMsg.P_MessageSubject.Trim() + "|" + oMsg.P_PriorityHeaderValue);
            Assert.Equal(mOutgoing.P_OutQFolder, Path.GetDirectoryName(oMsg.P_FileName));
            string strFile = File.ReadAllText(oMsg.P_FileName);
            // The server prepends a Received header that names the HELO host.
            Assert.StartsWith("Received: From client.test", strFile);
            Assert.EndsWith("\r\nSubject: Hi\r\nX-Priority: 1 (Highest)\r\n\r\nBody\r\n.dot\r\n", strFile);
            // The size counts the whole saved file, including the prepended header.
            Assert.Equal(new FileInfo(oMsg.P_FileName).Length, oMsg.P_Size);
        }

        [Fact]
        public void CommandsOutOfOrderAreRefused()
        {
            // MAIL before HELO and RCPT before MAIL both get 500, but DATA before RCPT gets 503.
            Assert.Equal("500", Say("MAIL FROM:<a@firm.test>"));   // before HELO
            Assert.Equal("250", Say("HELO client.test"));
            Assert.Equal("500", Say("RCPT TO:<x@out.test>"));     // before MAIL
            Assert.Equal("250", Say("MAIL FROM:<a@firm.test>"));
            Assert.Equal("503", Say("DATA"));                     // before RCPT
            Assert.Equal("221", Say("QUIT"));
            Assert.Empty(mlistReceived);
            // A refused DATA leaves no temporary file in the out queue.
            Assert.Empty(Directory.GetFiles(mOutgoing.P_OutQFolder, "Lannetra*.tmp"));
        }
    }
}
