// Stand-in for MailBee.NET: MailBee.Global (the licence key it is given) and MailBee.Mime.MailMessage,
// which loads a MIME message with MimeKit and gives its decoded subject.
using System;
using System.IO;
using MimeKit;

namespace MailBee
{
    public static class Global { public static string LicenseKey { get; set; } }
}

namespace MailBee.Mime
{
    public class MailMessage : IDisposable
    {
        MimeMessage message;

        public void Reset() => message = null;

        public void LoadMessage(Stream input) => message = MimeMessage.Load(input);

        public string Subject => message?.Subject ?? "";

        public void Dispose() => message = null;
    }
}
