// Stand-in for Quiksoft.EasyMail.SMTP: builds the message with MimeKit and sends it through a real
// SMTP server with MailKit. SMTPServers(0) is the server used. Timeout is in seconds. Connect also
// logs in when AuthMode is not None (NTLM, LOGIN, or what the server offers for Kerberos).
// OptionFlags.set (2) leaves out the generated Date header so a custom "Date" header stands alone;
// other custom headers are added as given. Failures surface as the exception types below.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using Quiksoft.EasyMail.SSL;

namespace Quiksoft.EasyMail.SMTP
{
    public static class License { public static string Key { get; set; } }

    public enum SMTPAuthMode { None = 0, NTLM = 1, Login = 2, Kerberos = 4 }
    public enum RecipientType { To = 1, Primary = 1, CC = 2, CarbonCopy = 2, Bcc = 3, BlindCarbonCopy = 3 }
    public enum BodyPartFormat { Plain = 0, Text = 0, HTML = 1 }
    public enum BodyPartEncoding { SevenBit = 0, _7bit = 0, EightBit = 1, _8bit = 1, QuotedPrintable = 2, Base64 = 3, _Base64 = 3 }
    [Flags] public enum OptionFlags { None = 0, set = 2 }

    public class LicenseException : Exception { public LicenseException(string m) : base(m) { } }
    public class FileIOException : Exception { public FileIOException(string m, Exception e) : base(m, e) { } }
    public class SMTPAuthenticationException : Exception { public SMTPAuthenticationException(string m, Exception e) : base(m, e) { } }
    public class SMTPConnectionException : Exception { public SMTPConnectionException(string m, Exception e) : base(m, e) { } }
    public class SMTPProtocolException : Exception { public SMTPProtocolException(string m, Exception e) : base(m, e) { } }

    public class Address
    {
        public string Name { get; set; } = "";
        public string Email { get; set; } = "";
        internal MailboxAddress ToMailbox() => new MailboxAddress(Name ?? "", (Email ?? "").Trim());
    }

    public class Recipient : Address { public RecipientType Type { get; set; } = RecipientType.To; }

    public class RecipientCollection : List<Recipient>
    {
        public Recipient Add(string email, string name, RecipientType type)
        {
            var r = new Recipient { Email = email, Name = name, Type = type };
            Add(r);
            return r;
        }
    }

    public class BodyPart
    {
        BodyPartEncoding? encoding;
        public string Body { get; set; }
        public BodyPartFormat Format { get; set; }
        public BodyPartEncoding Encoding { get => encoding ?? BodyPartEncoding.SevenBit; set => encoding = value; }

        internal TextPart ToPart(Encoding charset)
        {
            var part = new TextPart(Format == BodyPartFormat.HTML ? "html" : "plain");
            part.SetText(charset ?? System.Text.Encoding.UTF8, Body ?? "");
            if (encoding.HasValue)
                part.ContentTransferEncoding = encoding == BodyPartEncoding.Base64 ? ContentEncoding.Base64
                    : encoding == BodyPartEncoding.QuotedPrintable ? ContentEncoding.QuotedPrintable
                    : encoding == BodyPartEncoding.EightBit ? ContentEncoding.EightBit : ContentEncoding.SevenBit;
            return part;
        }
    }

    public class BodyPartCollection : List<BodyPart>
    {
        public BodyPart Add(string body, BodyPartFormat format)
        {
            var p = new BodyPart { Body = body, Format = format };
            Add(p);
            return p;
        }
    }

    public class CustomHeader
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public class CustomHeaderCollection : List<CustomHeader>
    {
        public CustomHeader Add(string name, string value)
        {
            var h = new CustomHeader { Name = name, Value = value };
            Add(h);
            return h;
        }
    }

    public class Attachment
    {
        public Stream Stream { get; set; }
        public string Filename { get; set; }
        public CustomHeaderCollection CustomHeaders { get; } = new CustomHeaderCollection();

        internal MimePart ToPart()
        {
            byte[] data = ReadAll(Stream);
            string name = Path.GetFileName(Filename ?? "");
            var part = new MimePart(MimeTypes.GetMimeType(name == "" ? "file.bin" : name))
            {
                Content = new MimeContent(new MemoryStream(data)),
                ContentDisposition = new ContentDisposition(ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
            };
            foreach (var h in CustomHeaders)
            {
                if (string.Equals(h.Name, "Content-ID", StringComparison.OrdinalIgnoreCase)) part.ContentId = (h.Value ?? "").Trim('<', '>', ' ');
                else if (string.Equals(h.Name, "Content-Disposition", StringComparison.OrdinalIgnoreCase)) part.ContentDisposition = ContentDisposition.Parse(h.Value);
                else part.Headers.Add(h.Name, h.Value);
            }
            if (name != "") part.FileName = name;
            return part;
        }

        internal bool IsInline => CustomHeaders.Any(h => string.Equals(h.Name, "Content-Disposition", StringComparison.OrdinalIgnoreCase)
                                                        && (h.Value ?? "").Trim().StartsWith("inline", StringComparison.OrdinalIgnoreCase));

        // A MemoryStream is read even when closed; another stream is read from its start.
        internal static byte[] ReadAll(Stream s)
        {
            if (s is MemoryStream ms) return ms.ToArray();
            if (s == null) return new byte[0];
            if (s.CanSeek) s.Position = 0;
            var copy = new MemoryStream();
            s.CopyTo(copy);
            return copy.ToArray();
        }
    }

    public class AttachmentList : List<Attachment>
    {
        // (file path, name shown in the mail); the file is read now.
        public Attachment Add(string path, string name)
        {
            byte[] data;
            try { data = File.ReadAllBytes(path); }
            catch (Exception e) { throw new FileIOException("Cannot read attachment " + path + ": " + e.Message, e); }
            var a = new Attachment { Stream = new MemoryStream(data), Filename = string.IsNullOrEmpty(name) ? Path.GetFileName(path) : name };
            Add(a);
            return a;
        }

        public Attachment Add(Stream stream, string name)
        {
            var a = new Attachment { Stream = new MemoryStream(Attachment.ReadAll(stream)), Filename = name };
            Add(a);
            return a;
        }
    }

    public class EmailMessage
    {
        public Address From { get; set; } = new Address();
        public string Subject { get; set; } = "";
        public string MessageID { get; set; } = "";
        public OptionFlags OptionFlags { get; set; }
        public Encoding CharsetEncoding { get; set; } = Encoding.UTF8;
        public RecipientCollection Recipients { get; } = new RecipientCollection();
        public BodyPartCollection BodyParts { get; } = new BodyPartCollection();
        public AttachmentList Attachments { get; } = new AttachmentList();
        public CustomHeaderCollection CustomHeaders { get; } = new CustomHeaderCollection();

        public void Reset()
        {
            From = new Address();
            Subject = "";
            MessageID = "";
            OptionFlags = OptionFlags.None;
            CharsetEncoding = Encoding.UTF8;
            Recipients.Clear();
            BodyParts.Clear();
            Attachments.Clear();
            CustomHeaders.Clear();
        }

        internal MimeMessage ToMime()
        {
            var m = new MimeMessage();
            m.From.Add(From.ToMailbox());
            foreach (var r in Recipients)
                (r.Type == RecipientType.CC ? m.Cc : r.Type == RecipientType.Bcc ? m.Bcc : m.To).Add(r.ToMailbox());
            m.Subject = Subject ?? "";
            string id = (MessageID ?? "").Trim().Trim('<', '>');
            if (id != "") m.MessageId = id;

            var texts = BodyParts.Select(p => (MimeEntity)p.ToPart(CharsetEncoding)).ToList();
            MimeEntity body = texts.Count == 0 ? new TextPart("plain") { Text = "" } : texts.Count == 1 ? texts[0] : Wrap(new MultipartAlternative(), texts);
            var inline = Attachments.Where(a => a.IsInline).Select(a => (MimeEntity)a.ToPart()).ToList();
            if (inline.Count > 0) body = Wrap(new MultipartRelated(), new[] { body }.Concat(inline));
            var files = Attachments.Where(a => !a.IsInline).Select(a => (MimeEntity)a.ToPart()).ToList();
            if (files.Count > 0) body = Wrap(new Multipart("mixed"), new[] { body }.Concat(files));
            m.Body = body;

            if ((OptionFlags & OptionFlags.set) != 0) m.Headers.Remove(HeaderId.Date);
            foreach (var h in CustomHeaders) m.Headers.Add(h.Name, h.Value);
            return m;
        }

        static Multipart Wrap(Multipart mp, IEnumerable<MimeEntity> parts)
        {
            foreach (var p in parts) mp.Add(p);
            return mp;
        }
    }

    public class SMTPServer
    {
        public string Name { get; set; }
        public int Port { get; set; } = 25;
        public int Timeout { get; set; } = 30;
        public string Account { get; set; } = "";
        public string Password { get; set; } = "";
        public SMTPAuthMode AuthMode { get; set; }
    }

    public class SMTPServerCollection : List<SMTPServer>
    {
        public SMTPServer Add(string name)
        {
            var s = new SMTPServer { Name = name };
            Add(s);
            return s;
        }
    }

    public class SMTP : IDisposable
    {
        SmtpClient client;
        public SMTPServerCollection SMTPServers { get; } = new SMTPServerCollection();
        public string LogFile { get; set; }

        public void Connect() => Connect(null);

        public void Connect(SSLInterface ssl)
        {
            if (SMTPServers.Count == 0) throw new SMTPConnectionException("No SMTP server given", null);
            var s = SMTPServers[0];
            client?.Dispose();
            client = string.IsNullOrEmpty(LogFile) ? new SmtpClient() : new SmtpClient(new MailKit.ProtocolLogger(LogFile, true));
            client.Timeout = (s.Timeout > 0 ? s.Timeout : 30) * 1000;
            SSLInterface.Apply(client, ssl);
            try { client.Connect(s.Name, s.Port > 0 ? s.Port : 25, SSLInterface.Options(ssl)); }
            catch (Exception e) { throw new SMTPConnectionException(e.Message, e); }
            if (s.AuthMode == SMTPAuthMode.None || string.IsNullOrEmpty(s.Account)) return;
            var cred = new NetworkCredential(s.Account, s.Password ?? "");
            try
            {
                if (s.AuthMode == SMTPAuthMode.NTLM) client.Authenticate(new SaslMechanismNtlm(cred));
                else if (s.AuthMode == SMTPAuthMode.Login) client.Authenticate(new SaslMechanismLogin(cred));
                else client.Authenticate(cred);
            }
            catch (Exception e) { throw new SMTPAuthenticationException(e.Message, e); }
        }

        public void Send(EmailMessage message)
        {
            if (client == null || !client.IsConnected) throw new SMTPConnectionException("Not connected to an SMTP server", null);
            MimeMessage mime;
            try { mime = message.ToMime(); }
            catch (FileIOException) { throw; }
            catch (Exception e) { throw new SMTPProtocolException(e.Message, e); }
            try { client.Send(mime); }
            catch (AuthenticationException e) { throw new SMTPAuthenticationException(e.Message, e); }
            catch (Exception e) when (e is SmtpCommandException || e is SmtpProtocolException) { throw new SMTPProtocolException(e.Message, e); }
            catch (Exception e) { throw new SMTPConnectionException(e.Message, e); }
            message.MessageID = mime.MessageId ?? "";
        }

        public void Disconnect()
        {
            if (client != null && client.IsConnected) client.Disconnect(true);
        }

        public void Dispose()
        {
            client?.Dispose();
            client = null;
        }
    }
}
