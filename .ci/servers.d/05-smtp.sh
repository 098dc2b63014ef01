#!/usr/bin/env bash
# SMTP server for every e-mail the program sends (TaskLog, Email, Messaging): Debian's postfix
# on 127.0.0.1:25, offering STARTTLS with a self-signed certificate that Mono trusts. It asks for no
# login and delivers every message, for any address, into one Maildir: /var/mail/backend/mailbox/new.
# May be run again: what already runs is left alone.
set -euo pipefail
tls=/etc/ssl/backend-smtp mailbox=/var/mail/backend/mailbox

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/25 && head -c 3 <&3' 2>/dev/null | grep -q 220; }
if answers; then echo "smtp: already answering on 127.0.0.1:25"; exit 0; fi

if ! command -v postfix >/dev/null; then
  echo "postfix postfix/main_mailer_type select No configuration" | debconf-set-selections
  apt-get install -y -qq postfix openssl >/dev/null
fi

# The certificate names 127.0.0.1, the host the settings give; Mono trusts it through cert-sync.
if [ ! -e "$tls/cert.pem" ]; then
  mkdir -p "$tls"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" \
    -addext "subjectAltName=IP:127.0.0.1,DNS:127.0.0.1,DNS:localhost" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$tls/key.pem" -out "$tls/cert.pem" 2>/dev/null
  cp "$tls/cert.pem" /usr/local/share/ca-certificates/backend-smtp.crt
  update-ca-certificates >/dev/null 2>&1 || true
  ! command -v cert-sync >/dev/null || cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null
fi

mkdir -p "$mailbox"/{new,cur,tmp}
chown -R nobody:nogroup /var/mail/backend
echo '/./ OK' > /etc/postfix/backend-domains
echo '/./ mailbox/' > /etc/postfix/backend-mailbox
cat > /etc/postfix/main.cf <<CONF
compatibility_level = 3.6
myhostname = localhost
inet_interfaces = 127.0.0.1
inet_protocols = ipv4
mydestination =
mynetworks = 127.0.0.0/8
smtpd_relay_restrictions = permit_mynetworks, reject
smtpd_tls_cert_file = $tls/cert.pem
smtpd_tls_key_file = $tls/key.pem
smtpd_tls_security_level = may
virtual_mailbox_domains = regexp:/etc/postfix/backend-domains
virtual_mailbox_maps = regexp:/etc/postfix/backend-mailbox
virtual_mailbox_base = /var/mail/backend
virtual_uid_maps = static:65534
virtual_gid_maps = static:65534
maillog_file = /var/log/postfix-backend.log
alias_maps =
alias_database =
CONF
[ -s /etc/postfix/master.cf ] || cp /usr/share/postfix/master.cf.dist /etc/postfix/master.cf
postconf -F '*/*/chroot = n'
postfix check >/dev/null 2>&1 || true
postfix start >/dev/null 2>&1 || postfix reload >/dev/null 2>&1 || true
for _ in $(seq 1 30); do answers && { echo "smtp: postfix answering on 127.0.0.1:25, mailbox $mailbox"; exit 0; }; sleep 1; done
echo "smtp: postfix did not answer on 127.0.0.1:25" >&2; exit 1
