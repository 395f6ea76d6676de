#!/bin/bash
# Local mail servers for the suite (stand-ins for the site's SMTP, POP3 and IMAP servers), on loopback:
#   SMTP  127.0.0.1:25   postfix, no TLS; relays for 127.0.0.0/8 without login, AUTH PLAIN/LOGIN also offered
#   POP3  127.0.0.1:110  dovecot, plain USER/PASS or AUTH, no TLS
#   IMAP  127.0.0.1:143  dovecot, plain LOGIN or AUTH, no TLS (mailbox "Inbox")
#   (LMTP 127.0.0.1:24 and auth 127.0.0.1:12345 are internal: postfix -> dovecot)
# Accounts (login = password): helpdesk, crm, user1. Each receives mail for <name>@example.local
# and <name>@localhost; a login may be given with or without the domain. Mail for other domains
# stays queued in postfix. The EWS stand-in reads the same mailboxes over IMAP (see stubs/ExchangeWebServices).
# Idempotent: installs the Debian packages when missing, writes the configs from the templates
# beside this file (dovecot.conf, postfix.cf, users), starts what is not answering and waits for the ports.
set -e
DIR="$(cd "$(dirname "$0")" && pwd)"

if ! command -v dovecot >/dev/null || ! command -v postfix >/dev/null || [ ! -e /usr/lib/dovecot/lmtp ]; then
  echo "postfix postfix/main_mailer_type select Local only" | debconf-set-selections
  echo "postfix postfix/mailname string example.local" | debconf-set-selections
  export DEBIAN_FRONTEND=noninteractive
  apt-get install -y -q postfix dovecot-core dovecot-pop3d dovecot-imapd dovecot-lmtpd >/dev/null \
    || { apt-get update -q >/dev/null; apt-get install -y -q postfix dovecot-core dovecot-pop3d dovecot-imapd dovecot-lmtpd >/dev/null; }
fi

port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

# dovecot: virtual users in maildirs owned by vmail
id vmail >/dev/null 2>&1 || useradd -r -d /var/mail/suite -s /usr/sbin/nologin vmail
mkdir -p /var/mail/suite /var/lib/dovecot-suite
chown vmail:vmail /var/mail/suite
grep -v '^#' "$DIR/users" | sed 's/^\([^:]*\):\(.*\)$/\1:{PLAIN}\2/' > /etc/dovecot/suite-users
if ! port_open 143 || ! port_open 110 || ! port_open 24; then
  [ -f /run/dovecot-suite/master.pid ] && kill "$(cat /run/dovecot-suite/master.pid)" 2>/dev/null && sleep 1 || true
  dovecot -c "$DIR/dovecot.conf"
fi

# postfix: every account at both domains, delivered to dovecot over LMTP
: > /etc/postfix/suite_mailboxes
while IFS=: read -r user _; do
  [ -n "$user" ] && printf '%s@example.local x\n%s@localhost x\n' "$user" "$user" >> /etc/postfix/suite_mailboxes
done < <(grep -v '^#' "$DIR/users")
echo example.local > /etc/mailname
grep -v '^\s*\(#\|$\)' "$DIR/postfix.cf" | while IFS= read -r line; do postconf -e "$line"; done
postconf -F '*/*/chroot=n'
[ -f /etc/aliases.db ] || newaliases 2>/dev/null || true
if ! port_open 25; then
  postfix stop >/dev/null 2>&1 || true
  postfix start
else
  postfix reload >/dev/null 2>&1 || true
fi

for p in 25 110 143; do
  for i in $(seq 1 50); do port_open $p && break; sleep 0.2; done
  port_open $p || { echo "mail: port $p does not answer" >&2; exit 1; }
done
echo "mail servers up: SMTP 127.0.0.1:25, POP3 127.0.0.1:110, IMAP 127.0.0.1:143"
