#!/usr/bin/env bash
# Installs (when missing) and (re)starts the local mail servers of the tests and the example:
# Postfix for SMTP on 127.0.0.1:25 (STARTTLS, SASL AUTH through Dovecot, mail from localhost
# taken without AUTH) delivering mail for @localhost.localdomain into Maildirs, and Dovecot
# serving them over POP3 (plain and STLS on 127.0.0.1:110, TLS on 127.0.0.1:995).
# Test user: prova@localhost.localdomain, password prova123 (prova+ANY@ lands there too).
# Run as root; safe to run again.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
domain=localhost.localdomain
user=prova password=prova123

if ! dpkg -s postfix dovecot-pop3d ca-certificates-mono >/dev/null 2>&1; then
  echo "postfix postfix/main_mailer_type select Local only" | debconf-set-selections
  echo "postfix postfix/mailname string localhost" | debconf-set-selections
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q postfix dovecot-pop3d openssl ca-certificates ca-certificates-mono
fi

# One self-signed certificate for localhost, trusted by the system and Mono's store.
mkdir -p /etc/backend-mail
if ! [ -s /etc/backend-mail/localhost.crt ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
    -addext subjectAltName=DNS:localhost \
    -keyout /etc/backend-mail/localhost.key -out /etc/backend-mail/localhost.crt 2>/dev/null
fi
if ! cmp -s /etc/backend-mail/localhost.crt /usr/local/share/ca-certificates/backend-localhost.crt; then
  cp /etc/backend-mail/localhost.crt /usr/local/share/ca-certificates/backend-localhost.crt
  update-ca-certificates >/dev/null 2>&1
fi

# The mailbox owner and the one test user.
getent group vmail >/dev/null || groupadd --system vmail
id vmail >/dev/null 2>&1 || useradd --system -g vmail -d /var/mail/vhosts -s /usr/sbin/nologin vmail
mkdir -p /var/mail/vhosts/$domain
chown -R vmail:vmail /var/mail/vhosts
echo "$user@$domain:{PLAIN}$password" > /etc/backend-mail/users
echo "$user@$domain $domain/$user/" > /etc/postfix/vmailbox

postconf -e \
  "myhostname = localhost" "mydestination = localhost" "inet_interfaces = 127.0.0.1" \
  "inet_protocols = ipv4" "mynetworks = 127.0.0.0/8" "relayhost =" \
  "maillog_file = /var/log/postfix.log" "recipient_delimiter = +" \
  "virtual_mailbox_domains = $domain" "virtual_mailbox_base = /var/mail/vhosts" \
  "virtual_mailbox_maps = texthash:/etc/postfix/vmailbox" \
  "virtual_uid_maps = static:$(id -u vmail)" "virtual_gid_maps = static:$(getent group vmail | cut -d: -f3)" \
  "smtpd_tls_cert_file = /etc/backend-mail/localhost.crt" "smtpd_tls_key_file = /etc/backend-mail/localhost.key" \
  "smtpd_tls_security_level = may" "smtpd_sasl_auth_enable = yes" "smtpd_sasl_type = dovecot" \
  "smtpd_sasl_path = private/auth" \
  "smtpd_relay_restrictions = permit_mynetworks, permit_sasl_authenticated, reject_unauth_destination"
# No init system copies files into a chroot here, so the services run outside it.
postconf -F '*/*/chroot = n'

# (Re)start both, Dovecot first: Postfix's AUTH goes through its socket.
dovecot -c "$here/dovecot.conf" stop 2>/dev/null || true
for i in $(seq 50); do pgrep -x dovecot >/dev/null || break; sleep 0.1; done
# Neither keeps the caller's output open, so a caller reading it to the end is not held up.
dovecot -c "$here/dovecot.conf" </dev/null >>/var/log/dovecot.log 2>&1
postfix stop >/dev/null 2>&1 || true
postfix start </dev/null >>/var/log/postfix.log 2>&1
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/110) 2>/dev/null && exit 0
  sleep 0.2
done
echo "mail servers did not start; see /var/log/postfix.log and /var/log/dovecot.log" >&2
exit 1
