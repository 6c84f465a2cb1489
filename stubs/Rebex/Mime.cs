// Stand-in for the Rebex library (members used by RenroLin only): MIME message, options, headers and
// addresses, as views over MimeKit objects.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;
using MimeKit.Utils;

namespace Rebex.Mime
{
    /// <summary>Parsing options. MimeKit's parser is lenient anyway, so they are kept, not acted on.</summary>
    [Flags]
    public enum MimeOptions
    {
        OnlyParseHeaders = 1 << 8,
        DoNotParseMimeTree = 1 << 9,
        IgnoreInvalidBoundaries = 1 << 10,
        IgnoreLeadingFromLine = 1 << 11,
        IgnoreOffsetOnFolding = 1 << 12,
        IgnoreSuspectedFolding = 1 << 13,
        IgnoreUnknownEncodings = 1 << 14,
    }

    public class MimeMessage
    {
        private MimeKit.MimeMessage moKit;

        public MimeOptions Options { get; set; }

        public void Load(Stream input)
        {
            moKit = MimeKit.MimeMessage.Load(input);
        }
    }

    /// <summary>Never raised: MimeKit reports no per-header parse errors.</summary>
    public class MimeUnparsableHeaderEventArgs : EventArgs
    {
        public bool Ignore { get; set; }
        public string Name { get; private set; }
        public string Raw { get; private set; }
        public Exception Error { get; private set; }
        public string Status { get; private set; }
    }
}

namespace Rebex.Mime.Headers
{
    public class MimeHeader
    {
        internal readonly Header Kit;

        public MimeHeader(string name, string value)
        {
            Kit = new Header(name, value);
        }

        internal MimeHeader(Header oKit)
        {
            Kit = oKit;
        }

        public string Name
        {
            get { return Kit.Field; }
        }

        /// <summary>The value as it stands in the message, not decoded.</summary>
        public string Raw
        {
            get { return Encoding.UTF8.GetString(Kit.RawValue).Trim(); }
        }
    }

    /// <summary>
    /// All top-level headers of a message, Content-* included. MimeKit keeps the Content-* headers on
    /// the body, so this view joins the message's list and the body's list, and edits go to the right one.
    /// </summary>
    public class MimeHeaderCollection : IEnumerable<MimeHeader>
    {
        private readonly MimeKit.MimeMessage moMsg;

        internal MimeHeaderCollection(MimeKit.MimeMessage oMsg)
        {
            moMsg = oMsg;
        }

        private IEnumerable<KeyValuePair<HeaderList, Header>> All()
        {
            foreach (Header h in moMsg.Headers)
                yield return new KeyValuePair<HeaderList, Header>(moMsg.Headers, h);
            if (moMsg.Body != null)
                foreach (Header h in moMsg.Body.Headers)
                    yield return new KeyValuePair<HeaderList, Header>(moMsg.Body.Headers, h);
        }

        public int Count
        {
            get { return All().Count(); }
        }

        /// <summary>The first header of that name, or Nothing.</summary>
        public MimeHeader this[string name]
        {
            get
            {
                Header h = All().Select(p => p.Value).FirstOrDefault(x => string.Equals(x.Field, name, StringComparison.OrdinalIgnoreCase));
                return h == null ? null : new MimeHeader(h);
            }
        }

        public MimeHeader this[int index]
        {
            get { return new MimeHeader(All().ElementAt(index).Value); }
        }

        public void Add(string name, string value)
        {
            moMsg.Headers.Add(new Header(name, value));
        }

        public void Add(MimeHeader header)
        {
            moMsg.Headers.Add(header.Kit);
        }

        /// <summary>
        /// The index counts only the message's own headers, which come first in the joined view, so
        /// it matches this[int] up to their count; past it MimeKit throws rather than inserting
        /// among the body's Content-* headers as Rebex would.
        /// </summary>
        public void Insert(int index, string name, string value)
        {
            moMsg.Headers.Insert(index, new Header(name, value));
        }

        /// <summary>Returns how many were removed.</summary>
        public int Remove(string name)
        {
            var list = All().Where(p => string.Equals(p.Value.Field, name, StringComparison.OrdinalIgnoreCase)).ToList();
            foreach (var p in list)
                p.Key.Remove(p.Value);
            return list.Count;
        }

        public void Remove(MimeHeader header)
        {
            foreach (var p in All().Where(x => ReferenceEquals(x.Value, header.Kit)).ToList())
                p.Key.Remove(p.Value);
        }

        public void RemoveAt(int index)
        {
            var p = All().ElementAt(index);
            p.Key.Remove(p.Value);
        }

        public IEnumerator<MimeHeader> GetEnumerator()
        {
            return All().Select(p => new MimeHeader(p.Value)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class MailAddress
    {
        internal readonly MailboxAddress Kit;

        public MailAddress(string address, string displayName)
        {
            Kit = new MailboxAddress(displayName, address);
        }

        internal MailAddress(MailboxAddress oKit)
        {
            Kit = oKit;
        }

        public string Address { get { return Kit.Address; } }
        public string DisplayName { get { return Kit.Name ?? string.Empty; } }
        public string Host { get { return Kit.Domain; } }
        public string User { get { return Kit.LocalPart; } }

        /// <summary>RFC 822 form: Name &lt;addr&gt;.</summary>
        public override string ToString()
        {
            return Kit.ToString();
        }
    }

    /// <summary>Live view of a message's address header; groups are flattened.</summary>
    public class MailAddressCollection : IEnumerable<MailAddress>
    {
        internal readonly InternetAddressList Kit;

        internal MailAddressCollection(InternetAddressList oKit)
        {
            Kit = oKit;
        }

        public static implicit operator MailAddressCollection(string addresses)
        {
            return new MailAddressCollection(string.IsNullOrWhiteSpace(addresses) ? new InternetAddressList() : InternetAddressList.Parse(addresses));
        }

        public int Count
        {
            get { return Kit.Mailboxes.Count(); }
        }

        public MailAddress this[int index]
        {
            get { return new MailAddress(Kit.Mailboxes.ElementAt(index)); }
            set { Replace(Kit, Kit.Mailboxes.ElementAt(index), value.Kit); }
        }

        /// <summary>Parses the text; throws on bad syntax.</summary>
        /// <summary>Parses the text (throws on bad syntax); an empty text adds nothing.</summary>
        public void Add(string address)
        {
            if (string.IsNullOrWhiteSpace(address))
                return;
            Kit.AddRange(InternetAddressList.Parse(address));
        }

        /// <summary>Replaces the target header's addresses with copies of these.</summary>
        internal void CopyTo(InternetAddressList oTarget)
        {
            List<MailboxAddress> list = Kit.Mailboxes.Select(m => new MailboxAddress(m.Name, m.Address)).ToList();
            oTarget.Clear();
            oTarget.AddRange(list);
        }

        private static bool Replace(InternetAddressList oList, MailboxAddress oOld, MailboxAddress oNew)
        {
            for (int i = 0; i < oList.Count; i++)
            {
                if (ReferenceEquals(oList[i], oOld))
                {
                    oList[i] = oNew;
                    return true;
                }
                if (oList[i] is GroupAddress oGroup && Replace(oGroup.Members, oOld, oNew))
                    return true;
            }
            return false;
        }

        public IEnumerator<MailAddress> GetEnumerator()
        {
            return Kit.Mailboxes.Select(m => new MailAddress(m)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class ContentType
    {
        private readonly MimeKit.ContentType moKit;

        internal ContentType(MimeKit.ContentType oKit)
        {
            moKit = oKit;
        }

        /// <summary>"type/subtype".</summary>
        public string MediaType
        {
            get { return moKit.MimeType; }
        }

        public MimeParameterList Parameters
        {
            get { return new MimeParameterList(moKit.Parameters); }
        }
    }

    public class MimeParameterList
    {
        private readonly ParameterList moKit;

        internal MimeParameterList(ParameterList oKit)
        {
            moKit = oKit;
        }

        public string this[string name]
        {
            get { return moKit[name]; }
        }
    }

    public class ContentDisposition
    {
        internal ContentDisposition(string strFileName)
        {
            FileName = strFileName;
        }

        public string FileName { get; private set; }
    }

    public class MessageId
    {
        internal MessageId(string strId)
        {
            Id = strId;
        }

        /// <summary>With its angle brackets.</summary>
        public string Id { get; private set; }
    }

    public class MailDateTime
    {
        private readonly DateTimeOffset mdtValue;

        internal MailDateTime(DateTimeOffset dtValue)
        {
            mdtValue = dtValue;
        }

        public override string ToString()
        {
            return DateUtils.FormatDate(mdtValue);
        }
    }
}
