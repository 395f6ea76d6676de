// Stand-in for the EWS Managed API's items, messages and attachments (Microsoft.Exchange.WebServices.Data),
// built from and into MIME with MimeKit; the mailbox work is in ExchangeService.cs.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MailKit;
using MimeKit;

namespace Microsoft.Exchange.WebServices.Data
{
    public class Item
    {
        internal ExchangeService Service;
        public ItemId Id { get; internal set; }
        public string Subject { get; set; } = "";
        public DateTime DateTimeReceived { get; internal set; }
    }

    public class Contact : Item { }
    public class Appointment : Item { }

    public class MessageBody
    {
        public MessageBody() { }
        public MessageBody(BodyType bodyType, string text) { BodyType = bodyType; Text = text; }
        public BodyType BodyType { get; set; } = BodyType.HTML;
        public string Text { get; set; } = "";
        public static implicit operator MessageBody(string text) => new MessageBody(BodyType.HTML, text);
    }

    public class EmailAddress
    {
        public EmailAddress() { }
        public EmailAddress(string smtpAddress) { Address = smtpAddress; }
        public EmailAddress(string name, string smtpAddress) { Name = name; Address = smtpAddress; }
        public string Name { get; set; } = "";
        public string Address { get; set; } = "";
        internal MailboxAddress ToMailbox() => new MailboxAddress(Name ?? "", (Address ?? "").Trim());
        internal static EmailAddress From(MailboxAddress m) => m == null ? null : new EmailAddress(m.Name ?? "", m.Address ?? "");
    }

    public class EmailAddressCollection : List<EmailAddress>
    {
        public EmailAddress Add(string name, string smtpAddress)
        {
            var a = new EmailAddress(name, smtpAddress);
            Add(a);
            return a;
        }

        internal void Load(InternetAddressList list) { Clear(); AddRange(list.Mailboxes.Select(EmailAddress.From)); }
        internal void Save(InternetAddressList list) => list.AddRange(this.Select(a => a.ToMailbox()));
    }

    public class MimeContent { public byte[] Content { get; internal set; } }

    public abstract class Attachment
    {
        public string Name { get; set; } = "";
        public string ContentType { get; set; } = "";
        public string ContentId { get; set; }
        public bool IsInline { get; set; }
        public string ContentLocation { get; set; }
        public int Size { get; internal set; }
    }

    public class FileAttachment : Attachment
    {
        public byte[] Content { get; internal set; }
        public void Load() { }
        public void Load(Stream stream) => stream.Write(Content, 0, Content.Length);

        internal MimePart ToPart() => new MimePart(string.IsNullOrEmpty(ContentType) ? MimeTypes.GetMimeType(Name ?? "") : ContentType)
        {
            Content = new MimeKit.MimeContent(new MemoryStream(Content ?? new byte[0])),
            ContentDisposition = new ContentDisposition(IsInline ? ContentDisposition.Inline : ContentDisposition.Attachment) { FileName = Name },
            ContentTransferEncoding = ContentEncoding.Base64,
            ContentId = string.IsNullOrEmpty(ContentId) ? null : ContentId,
        };
    }

    public class ItemAttachment : Attachment { public Item Item { get; internal set; } public void Load() { } }

    public class AttachmentCollection : List<Attachment>
    {
        public FileAttachment AddFileAttachment(string fileName) => AddFileAttachment(Path.GetFileName(fileName), fileName);
        public FileAttachment AddFileAttachment(string name, string fileName) => Add(name, File.ReadAllBytes(fileName));

        public FileAttachment AddFileAttachment(string name, Stream contentStream)
        {
            var copy = new MemoryStream();
            if (contentStream.CanSeek) contentStream.Position = 0;
            contentStream.CopyTo(copy);
            return Add(name, copy.ToArray());
        }

        FileAttachment Add(string name, byte[] content)
        {
            var a = new FileAttachment { Name = name, Content = content, Size = content.Length, ContentType = MimeTypes.GetMimeType(name ?? "") };
            Add(a);
            return a;
        }
    }

    public class EmailMessage : Item
    {
        public EmailMessage(ExchangeService service) { Service = service; }

        public MessageBody Body { get; set; } = new MessageBody();
        public MessageBody TextBody { get; internal set; }
        public EmailAddress From { get; set; }
        public EmailAddress Sender { get; internal set; }
        public EmailAddressCollection ToRecipients { get; } = new EmailAddressCollection();
        public EmailAddressCollection CcRecipients { get; } = new EmailAddressCollection();
        public EmailAddressCollection BccRecipients { get; } = new EmailAddressCollection();
        public AttachmentCollection Attachments { get; } = new AttachmentCollection();
        public bool HasAttachments => Attachments.Any(a => !a.IsInline);
        public MimeContent MimeContent { get; internal set; }

        public void Load() => Load(null);

        public void Load(PropertySet properties)
        {
            var uid = new UniqueId(uint.Parse(Id.UniqueId));
            byte[] raw = Service.WithInbox(inbox =>
            {
                var ms = new MemoryStream();
                using (var s = inbox.GetStream(uid, string.Empty)) s.CopyTo(ms);
                return ms.ToArray();
            });
            Fill(MimeMessage.Load(new MemoryStream(raw)), raw);
        }

        void Fill(MimeMessage m, byte[] raw)
        {
            MimeContent = new MimeContent { Content = raw };
            Subject = m.Subject ?? "";
            Body = m.HtmlBody != null ? new MessageBody(BodyType.HTML, m.HtmlBody) : new MessageBody(BodyType.Text, m.TextBody ?? "");
            TextBody = new MessageBody(BodyType.Text, m.TextBody ?? "");
            From = EmailAddress.From(m.From.Mailboxes.FirstOrDefault());
            Sender = EmailAddress.From(m.Sender) ?? From;
            ToRecipients.Load(m.To);
            CcRecipients.Load(m.Cc);
            BccRecipients.Load(m.Bcc);
            Attachments.Clear();
            foreach (var e in m.BodyParts)
            {
                if (e is TextPart t && !t.IsAttachment) continue;
                if (e is MessagePart mp)
                {
                    var inner = new EmailMessage(Service);
                    var bytes = new MemoryStream();
                    mp.Message.WriteTo(bytes);
                    inner.Fill(mp.Message, bytes.ToArray());
                    Attachments.Add(new ItemAttachment { Item = inner, Name = mp.Message.Subject ?? "", ContentType = e.ContentType.MimeType, ContentId = e.ContentId, Size = (int)bytes.Length });
                }
                else if (e is MimePart p)
                {
                    var data = new MemoryStream();
                    p.Content?.DecodeTo(data);
                    Attachments.Add(new FileAttachment
                    {
                        Name = p.FileName ?? "", ContentType = p.ContentType.MimeType, ContentId = p.ContentId,
                        IsInline = !p.IsAttachment, Content = data.ToArray(), Size = (int)data.Length,
                    });
                }
            }
        }

        public void Send()
        {
            var m = new MimeMessage();
            m.From.Add(From != null ? From.ToMailbox() : new MailboxAddress("", Service.Sender));
            ToRecipients.Save(m.To);
            CcRecipients.Save(m.Cc);
            BccRecipients.Save(m.Bcc);
            m.Subject = Subject ?? "";
            MimeEntity body = new TextPart(Body?.BodyType == BodyType.Text ? "plain" : "html") { Text = Body?.Text ?? "" };
            var files = Attachments.OfType<FileAttachment>().ToList();
            if (files.Any(a => a.IsInline))
            {
                var related = new MultipartRelated { body };
                foreach (var a in files.Where(a => a.IsInline)) related.Add(a.ToPart());
                body = related;
            }
            if (files.Any(a => !a.IsInline))
            {
                var mixed = new Multipart("mixed") { body };
                foreach (var a in files.Where(a => !a.IsInline)) mixed.Add(a.ToPart());
                body = mixed;
            }
            m.Body = body;
            Service.Submit(m);
        }

        public void Delete(DeleteMode deleteMode)
        {
            var uid = new UniqueId(uint.Parse(Id.UniqueId));
            Service.WithInbox(inbox =>
            {
                inbox.AddFlags(uid, MessageFlags.Deleted, true);
                try { inbox.Expunge(new[] { uid }); }
                catch (NotSupportedException) { inbox.Expunge(); }
                return true;
            });
        }
    }
}
