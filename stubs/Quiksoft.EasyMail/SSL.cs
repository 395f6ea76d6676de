// Stand-in for Quiksoft.EasyMail.SSL: the SSL/TLS settings object whose GetInterface result the
// SMTP, POP3 and IMAP4 stand-ins take in Connect. The protocol choice is handed on to MailKit.
using System.Security.Authentication;
using MailKit.Security;

namespace Quiksoft.EasyMail.SSL
{
    public static class License { public static string Key { get; set; } }

    public enum SecureProtocol { None = 0, SSL2orSSL3 = 3, TLS1_0 = 12, TLS1_1 = 48, TLS1_2 = 192, TLS = 252 }

    public class SSL
    {
        public SecureProtocol SecureProtocol { get; set; } = SecureProtocol.TLS;
        public bool StartTLS { get; set; }
        public SSLInterface GetInterface() => new SSLInterface { Protocol = SecureProtocol, StartTLS = StartTLS };
    }

    public class SSLInterface
    {
        public SecureProtocol Protocol { get; set; }
        public bool StartTLS { get; set; }

        internal static SecureSocketOptions Options(SSLInterface ssl) =>
            ssl == null || ssl.Protocol == SecureProtocol.None ? SecureSocketOptions.None
            : ssl.StartTLS ? SecureSocketOptions.StartTls : SecureSocketOptions.SslOnConnect;

        internal static SslProtocols Protocols(SSLInterface ssl)
        {
            switch (ssl?.Protocol)
            {
                case SecureProtocol.TLS1_0: return SslProtocols.Tls;
                case SecureProtocol.TLS1_1: return SslProtocols.Tls11;
                case SecureProtocol.TLS1_2: return SslProtocols.Tls12;
                default: return SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12;
            }
        }

        internal static void Apply(MailKit.MailService client, SSLInterface ssl)
        {
            if (ssl != null) client.SslProtocols = Protocols(ssl);
        }
    }
}
