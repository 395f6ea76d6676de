// Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices.Data): an Exchange mailbox is
// reached through the local IMAP and SMTP servers with MailKit, without TLS.
// Mapping: ExchangeService.Url's host is the IMAP and SMTP host; the IMAP port is appSetting
// "EWSImapPort" (default 143), the SMTP port appSetting "EWSSmtpPort" (default 25). WebCredentials'
// user and password are the mailbox login (the domain is not used); Timeout (ms) is the socket timeout.
// FindItems lists the mailbox's Inbox (an item's Id is its IMAP UID; DateTimeReceived its arrival
// time); Load fetches the whole message; Delete(HardDelete) expunges it; Send submits by SMTP.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum ExchangeVersion { Exchange2007_SP1, Exchange2010, Exchange2010_SP1, Exchange2010_SP2, Exchange2013 }
    public enum WellKnownFolderName { Inbox }
    public enum SortDirection { Ascending, Descending }
    public enum DeleteMode { HardDelete }
    public enum BodyType { HTML, Text }

    public class ExchangeCredentials { }

    public class WebCredentials : ExchangeCredentials
    {
        internal readonly NetworkCredential Credential;
        public WebCredentials(string username, string password, string domain) { Credential = new NetworkCredential(username, password ?? ""); }
    }

    public class ExchangeService
    {
        public ExchangeService(ExchangeVersion version, TimeZoneInfo timeZone) { }

        public ExchangeCredentials Credentials { get; set; }
        public Uri Url { get; set; }
        public int Timeout { get; set; } = 100000;

        NetworkCredential Login => (Credentials as WebCredentials)?.Credential ?? new NetworkCredential();

        static int Setting(string name, int fallback) => int.TryParse(ConfigurationManager.AppSettings[name], out var v) && v > 0 ? v : fallback;

        internal T WithInbox<T>(Func<IMailFolder, T> work)
        {
            if (Url == null) throw new InvalidOperationException("The Url property on the ExchangeService object must be set.");
            using (var client = new ImapClient { Timeout = Timeout })
            {
                client.Connect(Url.Host, Setting("EWSImapPort", 143), SecureSocketOptions.None);
                client.Authenticate(Login);
                client.Inbox.Open(FolderAccess.ReadWrite);
                var result = work(client.Inbox);
                client.Disconnect(true);
                return result;
            }
        }

        internal void Submit(MimeMessage message)
        {
            using (var client = new SmtpClient { Timeout = Timeout })
            {
                client.Connect(Url.Host, Setting("EWSSmtpPort", 25), SecureSocketOptions.None);
                if (client.Capabilities.HasFlag(SmtpCapabilities.Authentication) && !string.IsNullOrEmpty(Login.UserName)) client.Authenticate(Login);
                client.Send(message);
                client.Disconnect(true);
            }
        }

        internal string Sender => Login.UserName;

        public FindItemsResults<Item> FindItems(WellKnownFolderName folder, ItemView view) => WithInbox(inbox =>
        {
            var results = new FindItemsResults<Item> { TotalCount = inbox.Count };
            if (inbox.Count == 0) return results;
            var found = inbox.Fetch(0, -1, MessageSummaryItems.UniqueId | MessageSummaryItems.InternalDate | MessageSummaryItems.Envelope).ToList();
            foreach (var order in view.OrderBy.Sorts)
                found = (order.Value == SortDirection.Ascending ? found.OrderBy(s => s.InternalDate) : found.OrderByDescending(s => s.InternalDate)).ToList();
            foreach (var s in found.Take(view.PageSize))
                results.Items.Add(new EmailMessage(this)
                {
                    Id = new ItemId { UniqueId = s.UniqueId.Id.ToString() },
                    Subject = s.Envelope?.Subject ?? "",
                    DateTimeReceived = s.InternalDate?.LocalDateTime ?? DateTime.MinValue,
                });
            return results;
        });
    }

    public class PropertyDefinition { internal string Name; }

    public static class ItemSchema
    {
        public static readonly PropertyDefinition DateTimeReceived = new PropertyDefinition { Name = "DateTimeReceived" };
        public static readonly PropertyDefinition MimeContent = new PropertyDefinition { Name = "MimeContent" };
    }

    public class PropertySet
    {
        public PropertySet(params PropertyDefinition[] properties) { }
    }

    public class OrderByCollection
    {
        internal readonly List<KeyValuePair<PropertyDefinition, SortDirection>> Sorts = new List<KeyValuePair<PropertyDefinition, SortDirection>>();
        public void Add(PropertyDefinition property, SortDirection direction) => Sorts.Add(new KeyValuePair<PropertyDefinition, SortDirection>(property, direction));
    }

    public class ItemView
    {
        public ItemView(int pageSize) { PageSize = pageSize; }
        public int PageSize { get; }
        public OrderByCollection OrderBy { get; } = new OrderByCollection();
    }

    public class FindItemsResults<T>
    {
        public int TotalCount { get; internal set; }
        public List<T> Items { get; } = new List<T>();
    }

    public class ItemId { public string UniqueId { get; internal set; } }
}
