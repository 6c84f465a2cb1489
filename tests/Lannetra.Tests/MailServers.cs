/*
 * Loopback mail servers that the tests run the mail service against. There is a line-based TCP
 * base class, and SMTP and POP3 subclasses built on it. The base class accepts connections on a
 * background task. For each received line it records the line in PLines and writes whatever the
 * subclass's Answer returns. Subclasses keep their protocol state in fields that last from one
 * session to the next. Tests read results through locked snapshots (MMsgs, PCount) and wait for
 * conditions with MWaitFor.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Lannetra.Tests
{
    /// <summary>Line-based test server on 127.0.0.1 with a free port; serves sessions one after another.</summary>
    public abstract class CLineServer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the operating system pick a free port; PPort reads the chosen one, which is
        /// known once Start has run in the constructor.
        /// </summary>
        readonly TcpListener mListener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// Every line any client sent, across all sessions; the server task adds to it under a
        /// lock, so readers on other threads should lock it too.
        /// </summary>
        public readonly List<string> PLines = new List<string>();

        protected CLineServer(string strGreeting)
        {
            mListener.Start();
            // Each client is handled inline in the accept loop, so a second client waits until the
            // first session ends; Stop in Dispose makes AcceptTcpClient throw, which ends the
            // task.
            Task.Run(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = mListener.AcceptTcpClient(); } catch (Exception) { return; }
                    using (client)
                    {
                        var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
                        // CRLF line endings and a flush after each write, so each reply reaches
                        // the client at once; a reply with embedded CRLFs goes out as several
                        // protocol lines.
                        var writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                        try
                        {
                            writer.WriteLine(strGreeting);
                            string strLine;
                            // ReadLine returns null when the client closes, ending the session; an
                            // IOException from a dropped connection ends it too, and the loop goes
                            // back to accepting.
                            while ((strLine = reader.ReadLine()) != null)
                            {
                                lock (PLines) PLines.Add(strLine);
                                bool fClose;
                                string strReply = Answer(strLine, out fClose);
                                // An empty answer sends nothing, as for body lines inside SMTP
                                // DATA.
                                if (strReply.Length > 0) writer.WriteLine(strReply);
                                if (fClose) break;
                            }
                        }
                        catch (IOException) { }
                    }
                }
            });
        }

        public int PPort { get { return ((IPEndPoint)mListener.LocalEndpoint).Port; } }

        /// <summary>Reply to a line ("" for none); fClose ends the session after the reply.</summary>
        protected abstract string Answer(string strLine, out bool fClose);

        /// <summary>
        /// Polls fDone every 100 ms, intSeconds * 10 times: with the default 30 that is up to 300
        /// checks, about 30 seconds. Returns false if fDone never held; it reads no server state,
        /// so any instance can wait on any condition.
        /// </summary>
        public bool MWaitFor(Func<bool> fDone, int intSeconds = 30)
        {
            for (int i = 0; i < intSeconds * 10; i++)
            {
                if (fDone()) return true;
                Thread.Sleep(100);
            }
            return false;
        }

        public void Dispose() { mListener.Stop(); }
    }

    /// <summary>A message an SMTP test server received.</summary>
    public class CSmtpMsg
    {
        public string From;
        public List<string> Rcpts = new List<string>();
        public StringBuilder Data = new StringBuilder();
    }

    /// <summary>
    /// SMTP server that takes every message but refuses the recipients listed in PRefused (550);
    /// with PPassword set it offers AUTH PLAIN and takes any user with that password.
    /// </summary>
    public class CSmtpSink : CLineServer
    {
        /// <summary>
        /// Completed messages, added when the DATA terminator arrives; read them through MMsgs.
        /// </summary>
        public readonly List<CSmtpMsg> PMsgs = new List<CSmtpMsg>();
        /// <summary>
        /// Matched whole and case-sensitively against the text between the angle brackets of RCPT.
        /// </summary>
        public readonly List<string> PRefused = new List<string>();
        public string PPassword;
        /// <summary>
        /// The message being built between MAIL and the end of DATA, and the DATA-mode flag; both
        /// belong to the server, not to one session.
        /// </summary>
        CSmtpMsg mCurrent;
        bool mfData;

        public CSmtpSink() : base("220 localhost test SMTP server") { }

        protected override string Answer(string strLine, out bool fClose)
        {
            fClose = false;
            // In DATA mode every line except a lone "." becomes body text with its CRLF restored;
            // no command is parsed until the terminator.
            if (mfData)
            {
                if (strLine != ".") { mCurrent.Data.Append(strLine).Append("\r\n"); return ""; }
                mfData = false;
                lock (PMsgs) PMsgs.Add(mCurrent);
                return "250 queued";
            }
            // Splitting on space and colon yields the verb alone: "MAIL FROM:<a@x>" gives MAIL,
            // "RCPT TO:<b@x>" gives RCPT.
            string strCmd = strLine.Split(' ', ':')[0].ToUpperInvariant();
            switch (strCmd)
            {
                // Hyphenated lines are continuation lines of one reply; AUTH PLAIN is offered only
                // when PPassword is set.
                case "EHLO": return "250-localhost\r\n250-SIZE 10000000\r\n" + (PPassword == null ? "" : "250-AUTH PLAIN\r\n") + "250 8BITMIME";
                case "AUTH":
                    // AUTH PLAIN carries base64 of authzid, NUL, user, NUL, password; checking
                    // only the tail after the last NUL accepts any user name with the right
                    // password.
                    string strPlain = Encoding.UTF8.GetString(Convert.FromBase64String(strLine.Split(' ').Last()));
                    return strPlain.EndsWith("\0" + PPassword) ? "235 2.7.0 authenticated" : "535 5.7.8 authentication failed";
                case "MAIL":
                    mCurrent = new CSmtpMsg { From = Between(strLine) };
                    return "250 ok";
                case "RCPT":
                    string strRcpt = Between(strLine);
                    // A refused recipient gets 550 and is left out of Rcpts, while the message is
                    // still taken for the other recipients.
                    if (PRefused.Contains(strRcpt)) return "550 5.1.1 no such user";
                    mCurrent.Rcpts.Add(strRcpt);
                    return "250 ok";
                case "DATA":
                    mfData = true;
                    return "354 end with <CRLF>.<CRLF>";
                case "QUIT":
                    fClose = true;
                    return "221 bye";
                // Any other command, such as RSET or NOOP, gets 250 and changes nothing.
                default: return "250 ok";
            }
        }

        /// <summary>
        /// Returns the text between the first '&lt;' and the first '&gt;'. "MAIL FROM:&lt;a@x&gt;
        /// SIZE=9" gives "a@x"; without both brackets in that order the result is an empty string.
        /// </summary>
        static string Between(string strLine)
        {
            int i = strLine.IndexOf('<'), j = strLine.IndexOf('>');
            return i >= 0 && j > i ? strLine.Substring(i + 1, j - i - 1) : string.Empty;
        }

        /// <summary>
        /// Copied under the lock so callers can enumerate it while the server keeps adding.
        /// </summary>
        public CSmtpMsg[] MMsgs() { lock (PMsgs) return PMsgs.ToArray(); }
    }

    /// <summary>POP3 server with one mailbox (any user, password PPassword); DELE removes at QUIT.</summary>
    public class CPop3Server : CLineServer
    {
        /// <summary>
        /// Mailbox as (unique id, full text) pairs; a message's list position plus one is its POP3
        /// message number.
        /// </summary>
        readonly List<KeyValuePair<string, string>> mMsgs = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Message numbers marked by DELE; they are removed only at QUIT.
        /// </summary>
        readonly HashSet<int> mDeleted = new HashSet<int>();
        readonly string mstrPassword;
        /// <summary>
        /// Never reset, so ids stay unique after removals: the third MAdd gets "uid-3" even if the
        /// first two are gone.
        /// </summary>
        int mUid;

        public CPop3Server(string strPassword) : base("+OK test POP3 server ready") { mstrPassword = strPassword; }

        public void MAdd(string strMsg) { lock (mMsgs) mMsgs.Add(new KeyValuePair<string, string>("uid-" + (++mUid), strMsg)); }
        public int PCount { get { lock (mMsgs) return mMsgs.Count; } }
        /// <summary>Delay before each RETR answer, to keep a session running.</summary>
        public int PRetrDelayMs;

        protected override string Answer(string strLine, out bool fClose)
        {
            fClose = false;
            string[] arr = strLine.Split(' ');
            // The lock also spans the RETR sleep, so MAdd and PCount called from a test block
            // while a retrieval is delayed.
            lock (mMsgs)
            {
                int n;
                // The message for the numeric argument if it lies in 1..Count, else null; with
                // three messages, "RETR 2" picks the second.
                string strMsg = arr.Length > 1 && int.TryParse(arr[1], out n) && n >= 1 && n <= mMsgs.Count ? mMsgs[n - 1].Value : null;
                switch (arr[0].ToUpperInvariant())
                {
                    case "CAPA": return Multi("USER", "UIDL", "TOP");
                    case "PASS":
                        // A new login drops DELE marks left by an earlier session that ended
                        // without QUIT.
                        mDeleted.Clear();
                        return arr.Length > 1 && arr[1] == mstrPassword ? "+OK logged in" : "-ERR [AUTH] Invalid login";
                    // The size is the sum of the messages' character counts.
                    case "STAT": return string.Format("+OK {0} {1}", mMsgs.Count, mMsgs.Sum(m => m.Value.Length));
                    case "LIST": return Multi(mMsgs.Select((m, i) => (i + 1) + " " + m.Value.Length).ToArray());
                    case "UIDL": return Multi(mMsgs.Select((m, i) => (i + 1) + " " + m.Key).ToArray());
                    // Sends the header block up to the first blank line, whatever line count the
                    // command asks for.
                    case "TOP": return Multi(strMsg.Substring(0, strMsg.IndexOf("\r\n\r\n")) + "\r\n");
                    case "RETR":
                        Thread.Sleep(PRetrDelayMs);
                        return Multi(strMsg.TrimEnd());
                    case "DELE":
                        mDeleted.Add(int.Parse(arr[1]));
                        return "+OK deleted";
                    case "QUIT":
                        fClose = true;
                        // Removing the highest numbers first keeps lower positions valid: marks
                        // {1, 3} remove index 2, then index 0.
                        foreach (int i in mDeleted.OrderByDescending(i => i)) mMsgs.RemoveAt(i - 1);
                        mDeleted.Clear();
                        return "+OK bye";
                    default: return "+OK";
                }
            }
        }

        /// <summary>
        /// The base class's WriteLine adds the CRLF that completes the final "." line.
        /// </summary>
        static string Multi(params string[] arrLines) { return "+OK\r\n" + string.Join("\r\n", arrLines) + "\r\n."; }
    }
}
