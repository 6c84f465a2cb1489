// Stand-in for the Rebex library (members used by RenroLin only): mail message, attachments and
// resources, as views over a MimeKit message.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MimeKit;
using MimeKit.Cryptography;
using Rebex.Mime;
using Rebex.Mime.Headers;

namespace Rebex.Mail
{
    public enum MailFormat
    {
        Mime = 0,
    }

    public class MailMessage
    {
        internal MimeKit.MimeMessage Kit;

        public MailMessage()
        {
            Kit = new MimeKit.MimeMessage();
        }

        internal MailMessage(MimeKit.MimeMessage oKit)
        {
            Kit = oKit;
        }

#pragma warning disable 67
        public event EventHandler<MimeUnparsableHeaderEventArgs> UnparsableHeader;
#pragma warning restore 67

        public MimeOptions Options { get; set; }
        /// <summary>ENVID for delivery status notifications.</summary>
        public string EnvelopeId { get; set; }

        /// <summary>Reads from the stream's current position.</summary>
        public void Load(Stream input)
        {
            Kit = MimeKit.MimeMessage.Load(input);
        }

        public void Load(string fileName)
        {
            Kit = MimeKit.MimeMessage.Load(fileName);
        }

        public void Save(Stream output)
        {
            Kit.WriteTo(output);
        }

        public void Save(string fileName)
        {
            Kit.WriteTo(fileName);
        }

        /// <summary>
        /// The format argument is ignored, so the file is always written as MIME, whereas Rebex
        /// writes the format asked for.
        /// </summary>
        public void Save(string fileName, MailFormat format)
        {
            Save(fileName);
        }

        public MimeHeaderCollection Headers { get { return new MimeHeaderCollection(Kit); } }
        public MailAddressCollection From { get { return new MailAddressCollection(Kit.From); } }
        public MailAddressCollection ReplyTo { get { return new MailAddressCollection(Kit.ReplyTo); } }

        public MailAddressCollection To
        {
            get { return new MailAddressCollection(Kit.To); }
            set { value.CopyTo(Kit.To); }
        }

        public MailAddressCollection CC
        {
            get { return new MailAddressCollection(Kit.Cc); }
            set { value.CopyTo(Kit.Cc); }
        }

        public MailAddress Sender
        {
            get { return Kit.Sender == null ? null : new MailAddress(Kit.Sender); }
            set { Kit.Sender = value == null ? null : value.Kit; }
        }

        public string Subject
        {
            get { return Kit.Subject; }
            set { Kit.Subject = value; }
        }

        public MessageId MessageId
        {
            get { return string.IsNullOrEmpty(Kit.MessageId) ? null : new MessageId("<" + Kit.MessageId + ">"); }
        }

        public MailDateTime Date
        {
            get { return Kit.Headers.Contains(HeaderId.Date) ? new MailDateTime(Kit.Date) : null; }
        }

        public bool HasBodyText { get { return Kit.TextBody != null; } }
        public bool HasBodyHtml { get { return Kit.HtmlBody != null; } }

        public string BodyText
        {
            get { return Kit.TextBody ?? string.Empty; }
            set { SetBodies(value, Kit.HtmlBody); }
        }

        public string BodyHtml
        {
            get { return Kit.HtmlBody ?? string.Empty; }
            set { SetBodies(Kit.TextBody, value); }
        }

        public bool IsSigned
        {
            get { return Kit.Body is MultipartSigned || (Kit.Body as ApplicationPkcs7Mime)?.SecureMimeType == SecureMimeType.SignedData; }
        }

        public bool IsEncrypted
        {
            get { return Kit.Body is MultipartEncrypted || (Kit.Body as ApplicationPkcs7Mime)?.SecureMimeType == SecureMimeType.EnvelopedData; }
        }

        public AttachmentCollection Attachments
        {
            // Each read walks the MIME tree again and returns a new snapshot list, so parts added
            // to or removed from the message later are not seen by a collection taken earlier,
            // unlike the single live collection a Rebex message keeps.
            get { return new AttachmentCollection(this, Parts(false)); }
        }

        public LinkedResourceCollection Resources
        {
            get { return new LinkedResourceCollection(Parts(true)); }
        }

        /// <summary>Replaces the text/html bodies, keeping the attachments.</summary>
        private void SetBodies(string strText, string strHtml)
        {
            // Only attachments are carried over into the rebuilt body, so linked resources (the
            // non-root parts of a multipart/related) are dropped whenever either body is set,
            // whereas Rebex keeps them.
            var oBuilder = new BodyBuilder { TextBody = strText, HtmlBody = strHtml };
            foreach (MimeEntity e in Parts(false))
                oBuilder.Attachments.Add(e);
            Kit.Body = oBuilder.ToMessageBody();
            Kit.Body.Prepare(EncodingConstraint.SevenBit);
        }

        /// <summary>Adds a part; a single-part body becomes multipart/mixed.</summary>
        internal void AddPart(MimeEntity oPart)
        {
            if (Kit.Body is Multipart oMixed && oMixed.ContentType.IsMimeType("multipart", "mixed"))
            {
                oMixed.Add(oPart);
                return;
            }
            oMixed = new Multipart("mixed");
            if (Kit.Body != null)
                oMixed.Add(Kit.Body);
            oMixed.Add(oPart);
            Kit.Body = oMixed;
        }

        /// <summary>
        /// Leaf parts: resources are the non-root parts of a multipart/related; attachments are the
        /// others except the text and html bodies. An embedded message is one leaf.
        /// </summary>
        private List<MimeEntity> Parts(bool fResources)
        {
            var list = new List<MimeEntity>();
            Walk(Kit.Body, null, fResources, list);
            return list;
        }

        private static void Walk(MimeEntity oEntity, Multipart oParent, bool fResources, List<MimeEntity> list)
        {
            if (oEntity is Multipart oMulti)
            {
                foreach (MimeEntity oChild in oMulti)
                    Walk(oChild, oMulti, fResources, list);
                return;
            }
            if (oEntity == null)
                return;
            bool fResource = oParent is MultipartRelated oRelated && !ReferenceEquals(oRelated.Root, oEntity);
            bool fBody = oEntity is TextPart oText && !oText.IsAttachment && (oText.IsPlain || oText.IsHtml);
            if (fResources ? fResource : !fResource && !fBody)
                list.Add(oEntity);
        }
    }

    public class Attachment
    {
        internal readonly MimeEntity Kit;

        public Attachment()
        {
            Kit = new MimePart("application", "octet-stream")
            {
                ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
            };
        }

        public Attachment(byte[] content, string fileName)
            : this()
        {
            ((MimePart)Kit).Content = new MimeContent(new MemoryStream(content));
            FileName = fileName;
        }

        /// <summary>Attaches a whole message as message/rfc822.</summary>
        public Attachment(MailMessage message)
        {
            Kit = new MessagePart
            {
                Message = message.Kit,
                ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
            };
        }

        internal Attachment(MimeEntity oKit)
        {
            Kit = oKit;
        }

        public string FileName
        {
            get { return (Kit as MimePart)?.FileName ?? Kit.ContentDisposition?.FileName; }
            set
            {
                if (Kit is MimePart oPart)
                    oPart.FileName = value;
                else
                    (Kit.ContentDisposition ?? (Kit.ContentDisposition = new MimeKit.ContentDisposition())).FileName = value;
            }
        }

        public string DisplayName
        {
            get { return Kit.ContentType.Name ?? FileName; }
        }

        public Rebex.Mime.Headers.ContentType ContentType
        {
            get { return new Rebex.Mime.Headers.ContentType(Kit.ContentType); }
        }

        /// <summary>The embedded message of a message/rfc822 part, else Nothing.</summary>
        public MailMessage ContentMessage
        {
            get { return (Kit as MessagePart)?.Message == null ? null : new MailMessage(((MessagePart)Kit).Message); }
        }

        public void SetContent(string content, string mediaType)
        {
            var oType = MimeKit.ContentType.Parse(mediaType);
            Kit.ContentType.MediaType = oType.MediaType;
            Kit.ContentType.MediaSubtype = oType.MediaSubtype;
            ((MimePart)Kit).Content = new MimeContent(new MemoryStream(Encoding.UTF8.GetBytes(content)));
        }
    }

    public class AttachmentCollection
    {
        private readonly MailMessage moOwner;
        private readonly List<MimeEntity> mlist;

        internal AttachmentCollection(MailMessage oOwner, List<MimeEntity> list)
        {
            moOwner = oOwner;
            mlist = list;
        }

        public int Count { get { return mlist.Count; } }
        public Attachment this[int index] { get { return new Attachment(mlist[index]); } }

        public void Add(Attachment attachment)
        {
            moOwner.AddPart(attachment.Kit);
            mlist.Add(attachment.Kit);
        }
    }

    public class LinkedResource
    {
        private readonly MimeEntity moKit;

        internal LinkedResource(MimeEntity oKit)
        {
            moKit = oKit;
        }

        public Rebex.Mime.Headers.ContentDisposition ContentDisposition
        {
            get { return moKit.ContentDisposition == null ? null : new Rebex.Mime.Headers.ContentDisposition(moKit.ContentDisposition.FileName); }
        }

        public Rebex.Mime.Headers.ContentType ContentType
        {
            get { return moKit.ContentType == null ? null : new Rebex.Mime.Headers.ContentType(moKit.ContentType); }
        }
    }

    public class LinkedResourceCollection
    {
        private readonly List<MimeEntity> mlist;

        internal LinkedResourceCollection(List<MimeEntity> list)
        {
            mlist = list;
        }

        public int Count { get { return mlist.Count; } }
        public LinkedResource this[int index] { get { return new LinkedResource(mlist[index]); } }
    }
}
