// Stand-in for Quiksoft.EasyMail.POP3: a POP3 client on MailKit's Pop3Client. Message numbers are
// 1-based as on the wire; TimeOut is in seconds; deletions take effect at Disconnect (QUIT).
// The class POP3 holds a nested Pop3 (a POP3 itself): with both "Imports Quiksoft.EasyMail" and
// "Imports Quiksoft.EasyMail.POP3", Visual Basic binds "POP3.POP3" to the class and then looks
// inside it, so "New POP3.POP3" finds the nested one (VB names ignore case).
using System.IO;
using System.Net;
using MailKit.Net.Pop3;
using MailKit.Security;
using Quiksoft.EasyMail.SSL;

namespace Quiksoft.EasyMail.POP3
{
    public static class License { public static string Key { get; set; } }

    // Both spellings used by the callers: USER/PASS, APOP, SASL (AUTH) and CRAM-MD5.
    public enum AuthMode { PLAIN = 0, POP3AuthUSERPASS = 1, USER_ = 1, POP3AuthAPOP = 2, APOP = 2, POP3AuthSASL = 3, AUTH = 3, POP3AuthMD5 = 4 }

    public class POP3
    {
        public class Pop3 : POP3 { }

        Pop3Client client;
        public int TimeOut { get; set; } = 30;

        public void Connect(string host, int port) => Connect(host, port, null);

        public void Connect(string host, int port, SSLInterface ssl)
        {
            client?.Dispose();
            client = new Pop3Client { Timeout = (TimeOut > 0 ? TimeOut : 30) * 1000 };
            SSLInterface.Apply(client, ssl);
            client.Connect(host, port > 0 ? port : 110, SSLInterface.Options(ssl));
        }

        public void Login(string user, string password, AuthMode mode)
        {
            var cred = new NetworkCredential(user, password ?? "");
            switch (mode)
            {
                case AuthMode.PLAIN:
                case AuthMode.POP3AuthUSERPASS:
                    client.AuthenticationMechanisms.Clear();
                    client.Authenticate(cred);
                    break;
                case AuthMode.POP3AuthMD5:
                    client.Authenticate(new SaslMechanismCramMd5(cred));
                    break;
                default:
                    client.Authenticate(cred);
                    break;
            }
        }

        public int GetMessageCount() => client.Count;

        public string GetMessageID(int number) => client.GetMessageUid(number - 1);

        public void DownloadMessage(int number, Stream output)
        {
            using (var raw = client.GetStream(number - 1)) raw.CopyTo(output);
        }

        public void DeleteMessage(int number) => client.DeleteMessage(number - 1);

        public void Disconnect()
        {
            if (client != null && client.IsConnected) client.Disconnect(true);
            client?.Dispose();
            client = null;
        }
    }
}
