// Stand-in for Quiksoft.EasyMail.IMAP4: an IMAP client on MailKit's ImapClient. Message sets are
// strings of numbers, "a:b" ranges, "*" and commas, read as sequence numbers or UIDs by MessageID.
// TimeOut is in seconds. The class IMAP4 holds a nested Imap4 for the reason given in POP3.cs.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Security;
using Quiksoft.EasyMail.SSL;

namespace Quiksoft.EasyMail.IMAP4
{
    public static class License { public static string Key { get; set; } }

    public enum IMAP4AuthMode { IMAP4AuthUSERPASS = 0, LOGIN = 0, IMAP4AuthLOGIN = 1, IMAP4AuthSASL = 2, AUTH = 2, APOP = 3 }
    public enum MessageID { UniqueID = 0, SequenceNumber = 1 }

    public class Envelope
    {
        // Sender addresses ("Name <address>"), read with MoveNext/Current.
        public IEnumerator From { get; internal set; }
        public long UniqueID { get; internal set; }
        public string Subject { get; internal set; }
    }

    public class EnvelopeCollection : List<Envelope> { }

    public class IMAP4
    {
        public class Imap4 : IMAP4 { }

        ImapClient client;
        IMailFolder folder;
        public int TimeOut { get; set; } = 30;

        public void Connect(string host, int port) => Connect(host, port, null);

        public void Connect(string host, int port, SSLInterface ssl)
        {
            client?.Dispose();
            client = new ImapClient { Timeout = (TimeOut > 0 ? TimeOut : 30) * 1000 };
            SSLInterface.Apply(client, ssl);
            client.Connect(host, port > 0 ? port : 143, SSLInterface.Options(ssl));
        }

        public void Login(string user, string password, IMAP4AuthMode mode)
        {
            var cred = new NetworkCredential(user, password ?? "");
            if (mode == IMAP4AuthMode.LOGIN) client.AuthenticationMechanisms.Clear();
            if (mode == IMAP4AuthMode.IMAP4AuthLOGIN) client.Authenticate(new SaslMechanismLogin(cred));
            else client.Authenticate(cred);
        }

        public void SelectMailbox(string name)
        {
            folder = string.Equals(name, "INBOX", System.StringComparison.OrdinalIgnoreCase) ? client.Inbox : client.GetFolder(name);
            folder.Open(FolderAccess.ReadWrite);
        }

        public int MessageCount => folder.Count;

        public EnvelopeCollection GetEnvelopes(string messages, MessageID kind)
        {
            const MessageSummaryItems items = MessageSummaryItems.Envelope | MessageSummaryItems.UniqueId;
            var found = kind == MessageID.UniqueID ? folder.Fetch(Uids(messages), items) : folder.Fetch(Indexes(messages), items);
            var list = new EnvelopeCollection();
            foreach (var s in found)
                list.Add(new Envelope
                {
                    UniqueID = s.UniqueId.Id,
                    Subject = s.Envelope?.Subject,
                    From = (s.Envelope?.From.Mailboxes.Select(a => a.ToString()) ?? Enumerable.Empty<string>()).ToList().GetEnumerator(),
                });
            return list;
        }

        // The message is a number or a set string (its first message is taken).
        public void DownloadMessage(object message, MessageID kind, Stream output)
        {
            var raw = kind == MessageID.UniqueID ? folder.GetStream(Uids(System.Convert.ToString(message)).First(), string.Empty) : folder.GetStream(Indexes(System.Convert.ToString(message)).First(), string.Empty);
            using (raw) raw.CopyTo(output);
        }

        public void DeleteMessages(string messages, MessageID kind)
        {
            if (kind == MessageID.UniqueID) folder.AddFlags(Uids(messages), MessageFlags.Deleted, true);
            else folder.AddFlags(Indexes(messages), MessageFlags.Deleted, true);
        }

        public void Expunge() => folder.Expunge();

        public void Logout()
        {
            if (client != null && client.IsConnected) client.Disconnect(true);
            client?.Dispose();
            client = null;
            folder = null;
        }

        // Sequence numbers (1-based) as MailKit indexes (0-based); "*" is the last message.
        IList<int> Indexes(string set) => Numbers(set, folder.Count).Select(n => (int)n - 1).ToList();

        IList<UniqueId> Uids(string set)
        {
            long last = folder.Count > 0 ? folder.Fetch(new[] { folder.Count - 1 }, MessageSummaryItems.UniqueId)[0].UniqueId.Id : 0;
            return Numbers(set, last).Select(n => new UniqueId((uint)n)).ToList();
        }

        static IEnumerable<long> Numbers(string set, long last)
        {
            foreach (var item in (set ?? "").Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries))
            {
                var ends = item.Split(':').Select(x => x.Trim() == "*" ? last : long.Parse(x.Trim())).ToArray();
                for (long n = System.Math.Min(ends[0], ends[ends.Length - 1]); n <= System.Math.Max(ends[0], ends[ends.Length - 1]); n++) yield return n;
            }
        }
    }
}
