// Stand-in for Quiksoft.EasyMail.Parse: reads a MIME message with MimeKit. Body parts are the text
// parts that are not attachments; embedded objects are non-text parts with a Content-ID that are not
// attachments (HTMLStreamView serves them); every other leaf part is an attachment.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;

namespace Quiksoft.EasyMail.Parse
{
    public static class License { public static string Key { get; set; } }

    // Both spellings used by the callers (Visual Basic reads HTML and Html as one name).
    public enum BodyPartFormat { Unknown = 0, Text = 1, HTML = 2, RichTextEnriched = 3, Enriched = 3, RichTextRTF = 4, Rtf = 4, RichTextXML = 5, Xml = 5 }

    public class Address
    {
        public string Name { get; internal set; }
        public string EmailAddress { get; internal set; }
    }

    public class AddressCollection : List<Address>
    {
        internal AddressCollection(InternetAddressList list)
        {
            AddRange(list.Mailboxes.Select(m => new Address { Name = m.Name ?? "", EmailAddress = m.Address ?? "" }));
        }
    }

    public class BodyPart
    {
        public BodyPartFormat Format { get; internal set; }
        public string BodyText { get; internal set; }
    }

    public class BodyPartCollection : List<BodyPart>
    {
        public BodyPart GetBodyPart(BodyPartFormat format) => this.FirstOrDefault(p => p.Format == format);
    }

    public class EmailMessagePart
    {
        internal MimeEntity Entity;
        public string ContentType => Entity.ContentType.MimeType;
        public string ContentID => Entity.ContentId ?? "";
        public long Length => Data().Length;

        internal byte[] Data()
        {
            var ms = new MemoryStream();
            if (Entity is MimePart p && p.Content != null) p.Content.DecodeTo(ms);
            else if (Entity is MessagePart mp) mp.Message.WriteTo(ms);
            return ms.ToArray();
        }
    }

    public class Attachment
    {
        public EmailMessagePart EmailMessagePart { get; internal set; }
        public string Filename => EmailMessagePart.Entity.ContentDisposition?.FileName ?? EmailMessagePart.Entity.ContentType.Name ?? "";

        public string GetValidFileName()
        {
            string name = Filename;
            if (name == "")
                name = "attachment" + (MimeTypes.TryGetExtension(EmailMessagePart.ContentType, out var ext) ? ext : ".dat");
            name = Path.GetFileName(name.Replace('\\', '/'));
            foreach (char c in Path.GetInvalidFileNameChars().Concat(new[] { ':', '*', '?', '"', '<', '>', '|' })) name = name.Replace(c, '_');
            return name;
        }

        public void Save(Stream output)
        {
            var data = EmailMessagePart.Data();
            output.Write(data, 0, data.Length);
        }
    }

    public class AttachmentList : List<Attachment> { }

    public class EmailMessage
    {
        internal readonly MimeMessage Message;
        internal readonly List<MimeEntity> Embedded = new List<MimeEntity>();

        public EmailMessage(Stream input)
        {
            Message = MimeMessage.Load(input);
            foreach (var e in Message.BodyParts)
            {
                if (e is TextPart t && !t.IsAttachment)
                    BodyParts.Add(new BodyPart { Format = FormatOf(t), BodyText = t.Text ?? "" });
                else if (e.ContentId != null && !e.IsAttachment)
                    Embedded.Add(e);
                else
                    Attachments.Add(new Attachment { EmailMessagePart = new EmailMessagePart { Entity = e } });
            }
            From = new AddressCollection(Message.From);
            To = new AddressCollection(Message.To);
            CC = new AddressCollection(Message.Cc);
            BCC = new AddressCollection(Message.Bcc);
        }

        public string Subject => Message.Subject ?? "";
        public AddressCollection From { get; }
        public AddressCollection To { get; }
        public AddressCollection CC { get; }
        public AddressCollection BCC { get; }
        public BodyPartCollection BodyParts { get; } = new BodyPartCollection();
        public AttachmentList Attachments { get; } = new AttachmentList();

        static BodyPartFormat FormatOf(TextPart t)
        {
            switch (t.ContentType.MediaSubtype.ToLowerInvariant())
            {
                case "html": return BodyPartFormat.HTML;
                case "plain": return BodyPartFormat.Text;
                case "enriched":
                case "richtext": return BodyPartFormat.RichTextEnriched;
                case "rtf": return BodyPartFormat.RichTextRTF;
                case "xml": return BodyPartFormat.RichTextXML;
                default: return BodyPartFormat.Unknown;
            }
        }
    }

    // The HTML body with each "cid:" reference to an embedded object replaced by urlPrefix & N.
    // Streams(0) holds that body (UTF-8); Streams(N), N >= 1, the N-th embedded object.
    public class HTMLStreamView
    {
        public HTMLStreamView(EmailMessage message, string urlPrefix)
        {
            string body = message.BodyParts.GetBodyPart(BodyPartFormat.HTML)?.BodyText ?? "";
            var streams = new List<Stream>();
            int n = 0;
            foreach (var e in message.Embedded)
            {
                n++;
                var ms = new MemoryStream();
                if (e is MimePart p && p.Content != null) p.Content.DecodeTo(ms);
                ms.Position = 0;
                streams.Add(ms);
                body = ReplaceIgnoreCase(body, "cid:" + e.ContentId, urlPrefix + n);
            }
            Body = body;
            streams.Insert(0, new MemoryStream(Encoding.UTF8.GetBytes(body), 0, Encoding.UTF8.GetByteCount(body), false, true));
            Streams = streams.ToArray();
        }

        public Stream[] Streams { get; }
        public string Body { get; }

        static string ReplaceIgnoreCase(string text, string find, string with)
        {
            var sb = new StringBuilder();
            int at = 0, from = 0, i;
            while ((i = text.IndexOf(find, from, StringComparison.OrdinalIgnoreCase)) >= 0)
            {
                from = i + find.Length;
                // a longer content ID that starts with this one is another reference
                if (from < text.Length && "\"' \t\r\n>)".IndexOf(text[from]) < 0) continue;
                sb.Append(text, at, i - at).Append(with);
                at = from;
            }
            return sb.Append(text, at, text.Length - at).ToString();
        }
    }
}
