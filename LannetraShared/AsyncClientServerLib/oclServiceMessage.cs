using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using SocketServerLib.Message;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib.Message
{
    /// <summary>
    /// The one message of the remote-control link: commands from the remote control and the
    /// configuration tool to the service (type only), log lines, status lines and the countdown
    /// from the service to its clients (all fields).
    /// Payload: byte version, int32 type, int32 task index, int32 style, int32 state, bool append, UTF-8 text.
    /// </summary>
    public class oclServiceMessage : oclAbstractMessage
    {
        /// <summary>
        /// One value per meaning; the other names are the spellings the service uses for it.
        /// </summary>
        public enum MsgType
        {
            // service -> clients: general log (Session tab)
            LOGINFO = 1,
            GeneralMsg = LOGINFO,
            LogFileMessage = LOGINFO,
            Info = LOGINFO,
            Service = LOGINFO,
            MsgPmgMsgs = LOGINFO,
            // inbound task log, PTaskIndex = task
            LOGINBOUND = 2,
            InboundLog = LOGINBOUND,
            Normal = LOGINBOUND,
            MsgPmgError = LOGINBOUND,
            LogFileMessageIncoming = LOGINBOUND,
            // out-queue log
            LOGOUT_QUEUE = 3,
            OutQLog = LOGOUT_QUEUE,
            Log = LOGOUT_QUEUE,
            LogFileMessageOutgoing = LOGOUT_QUEUE,
            // out-send task log, PTaskIndex = task
            LOGOUT_SEND = 4,
            OutgoingLog = LOGOUT_SEND,
            Tasks = LOGOUT_SEND,
            STATUS = 5,
            STATUSBAR = 6,
            OUTQUEUE_MAINT_LOG = 7,
            // clients -> service
            CONNECT_START = 10,
            CONNECT_NOW = CONNECT_START,
            RequestStart = CONNECT_START,
            CONNECT_STOP = 11,
            RequestStop = CONNECT_STOP,
            PMG_CONSOLE_DISCONNECTED = 12,
            PMG_CONSOLE_EXITED_CORRECTLY = 13,
        }

        public enum MessageStyle
        {
            INFO = 0,
            Normal = INFO,
            Regular = INFO,
            WARNING = 1,
            Warning = WARNING,
            ERROR = 2,
            Error = ERROR,
            Critical = ERROR,
            PmgConnErr = ERROR,
            allsystems = ERROR,
            DEBUG = 3,
            Debug = DEBUG,
            Gray = DEBUG,
            OUTQUEUE = 4,
            OUTSEND = 5,
            OUTQMAINT = 6,
            Bluesmall = OUTQMAINT,
            Greensmall = OUTQMAINT,
            // shown as info by the remote control
            Success = 7,
            Important = 8,
            ImportantInfo = 9,
            Bold = 10,
            Italic = 11,
            PmgConn = 12,
        }

        public enum ConnState
        {
            Idle = 0,
            Connect = 1,
            Connected = Connect,
            Connecting = Connect,
            Kill_Connection = 2,
            Disconnecting = Kill_Connection,
            StopSession = Kill_Connection,
            Listen = 3,
            Download = 4,
            Send = 5,
            Send_To_Xeol = 6,
        }

        private const byte VERSION = 1;

        // raw fields, as on the wire
        private int mintMsgType;
        private int mintTaskIndex;
        private int mintMsgStyle;
        private int mintConnState;
        private bool mfAppendToPrev;
        private string mstrText = string.Empty;

        internal oclServiceMessage()
        {
        }

        public oclServiceMessage(MsgType messType)
        {
            mintMsgType = (int)messType;
            MSetMsgProperties();
        }

        public oclServiceMessage(MsgType messType, int taskIndex, MessageStyle messStyle, string messText, bool fAppendToPrev)
        {
            mintMsgType = (int)messType;
            mintTaskIndex = taskIndex;
            mintMsgStyle = (int)messStyle;
            mstrText = messText ?? string.Empty;
            mfAppendToPrev = fAppendToPrev;
            MSetMsgProperties();
        }

        public oclServiceMessage(ConnState connState, string messText)
        {
            mintMsgType = (int)MsgType.STATUSBAR;
            mintConnState = (int)connState;
            mstrText = messText ?? string.Empty;
            MSetMsgProperties();
        }

        public oclServiceMessage(string messText)
        {
            mintMsgType = (int)MsgType.STATUS;
            mstrText = messText ?? string.Empty;
            MSetMsgProperties();
        }

        public MsgType PMsgType { get; private set; }
        public MessageStyle PMsgStyle { get; private set; }
        public int PTaskIndex { get; private set; }
        private ConnState PConnState { get; set; }

        /// <summary>Sets the typed properties from the raw fields of a received message.</summary>
        public void MSetMsgProperties()
        {
            PMsgType = (MsgType)mintMsgType;
            PMsgStyle = (MessageStyle)mintMsgStyle;
            PConnState = (ConnState)mintConnState;
            PTaskIndex = mintTaskIndex;
        }

        /// <summary>The text without its trailing line break (the receiver ends lines itself).</summary>
        public string PMsgText(out bool fAppendToPrev)
        {
            fAppendToPrev = mfAppendToPrev;
            return mstrText.TrimEnd('\r', '\n');
        }

        public string PMsgText(out ConnState connState)
        {
            connState = PConnState;
            return mstrText.TrimEnd('\r', '\n');
        }

        public override byte[] MToBytes()
        {
            using (MemoryStream ms = new MemoryStream())
            using (BinaryWriter bw = new BinaryWriter(ms, Encoding.UTF8))
            {
                bw.Write(VERSION);
                bw.Write(mintMsgType);
                bw.Write(mintTaskIndex);
                bw.Write(mintMsgStyle);
                bw.Write(mintConnState);
                bw.Write(mfAppendToPrev);
                bw.Write(mstrText);
                bw.Flush();
                return ms.ToArray();
            }
        }

        public override void MFromBytes(byte[] payload)
        {
            using (BinaryReader br = new BinaryReader(new MemoryStream(payload), Encoding.UTF8))
            {
                if (br.ReadByte() != VERSION)
                    throw new InvalidDataException("Unknown message version.");
                mintMsgType = br.ReadInt32();
                mintTaskIndex = br.ReadInt32();
                mintMsgStyle = br.ReadInt32();
                mintConnState = br.ReadInt32();
                mfAppendToPrev = br.ReadBoolean();
                mstrText = br.ReadString();
            }
        }
    }

    /// <summary>The connection handler of both ends: its frames are oclServiceMessages.</summary>
    internal class oclServiceSocketHandler : oclAbstractTcpSocketClientHandler
    {
        internal oclServiceSocketHandler(Socket socket) : base(socket)
        {
        }

        protected override oclAbstractMessage CreateMessage()
        {
            return new oclServiceMessage();
        }
    }
}
