// Stand-in for the Rebex library (members used by RenroLin only): Begin/End pairs over the
// synchronous Pop3 and Smtp calls. The namespace must stay un-imported by callers: its
// SmtpExtensions would clash with the enum Rebex.Net.SmtpExtensions.
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Rebex.Mail;
using Rebex.Net;

namespace Rebex.Legacy
{
    /// <summary>Runs the call on a worker, then the callback; AsyncState is the given state; End* rethrows.</summary>
    internal static class CApm
    {
        internal static IAsyncResult Begin<T>(Func<T> work, AsyncCallback callback, object state)
        {
            Task<T> oTask = Task.Factory.StartNew(s => work(), state, CancellationToken.None, TaskCreationOptions.DenyChildAttach, TaskScheduler.Default);
            if (callback != null)
                oTask.ContinueWith(t => callback(t), TaskScheduler.Default);
            return oTask;
        }

        internal static IAsyncResult Begin(Action work, AsyncCallback callback, object state)
        {
            return Begin(() => { work(); return 0; }, callback, state);
        }

        internal static T End<T>(IAsyncResult asyncResult)
        {
            return ((Task<T>)asyncResult).GetAwaiter().GetResult();
        }
    }

    public static class Pop3Extensions
    {
        public static IAsyncResult BeginConnect(Pop3 client, string serverName, int serverPort, SslMode security, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Connect(serverName, serverPort, security), callback, state);
        }

        public static void EndConnect(Pop3 client, IAsyncResult asyncResult)
        {
            CApm.End<int>(asyncResult);
        }

        public static IAsyncResult BeginLogin(Pop3 client, string userName, string password, Pop3Authentication method, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Login(userName, password, method), callback, state);
        }

        public static void EndLogin(Pop3 client, IAsyncResult asyncResult)
        {
            CApm.End<int>(asyncResult);
        }

        public static IAsyncResult BeginGetMessageList(Pop3 client, Pop3ListFields fields, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.GetMessageList(fields), callback, state);
        }

        public static Pop3MessageCollection EndGetMessageList(Pop3 client, IAsyncResult asyncResult)
        {
            return CApm.End<Pop3MessageCollection>(asyncResult);
        }

        public static IAsyncResult BeginDisconnect(Pop3 client, bool rollback, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Disconnect(rollback), callback, state);
        }

        public static string EndDisconnect(Pop3 client, IAsyncResult asyncResult)
        {
            return CApm.End<string>(asyncResult);
        }

        public static IAsyncResult BeginDelete(Pop3 client, int sequenceNumber, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Delete(sequenceNumber), callback, state);
        }

        public static void EndDelete(Pop3 client, IAsyncResult asyncResult)
        {
            CApm.End<int>(asyncResult);
        }

        public static IAsyncResult BeginGetMessageHeaders(Pop3 client, int sequenceNumber, Stream output, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.GetMessageHeaders(sequenceNumber, output), callback, state);
        }

        public static long EndGetMessageHeaders(Pop3 client, IAsyncResult asyncResult)
        {
            return CApm.End<long>(asyncResult);
        }

        public static IAsyncResult BeginGetMessage(Pop3 client, int sequenceNumber, Stream output, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.GetMessage(sequenceNumber, output), callback, state);
        }

        public static long EndGetMessage(Pop3 client, IAsyncResult asyncResult)
        {
            return CApm.End<long>(asyncResult);
        }
    }

    public static class SmtpExtensions
    {
        public static IAsyncResult BeginConnect(Smtp client, string serverName, int serverPort, SslMode security, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Connect(serverName, serverPort, security), callback, state);
        }

        /// <summary>Returns the server's greeting.</summary>
        public static string EndConnect(Smtp client, IAsyncResult asyncResult)
        {
            return CApm.End<string>(asyncResult);
        }

        public static IAsyncResult BeginLogin(Smtp client, string userName, string password, SmtpAuthentication method, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Login(userName, password, method), callback, state);
        }

        public static void EndLogin(Smtp client, IAsyncResult asyncResult)
        {
            CApm.End<int>(asyncResult);
        }

        public static IAsyncResult BeginSend(Smtp client, MailMessage mail, string from, string recipients, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Send(mail, from, recipients), callback, state);
        }

        public static void EndSend(Smtp client, IAsyncResult asyncResult)
        {
            CApm.End<int>(asyncResult);
        }

        public static IAsyncResult BeginDisconnect(Smtp client, AsyncCallback callback, object state)
        {
            return CApm.Begin(() => client.Disconnect(), callback, state);
        }

        /// <summary>Returns the server's reply to QUIT.</summary>
        public static string EndDisconnect(Smtp client, IAsyncResult asyncResult)
        {
            return CApm.End<string>(asyncResult);
        }
    }
}
