#!/usr/bin/env bash
# Installs Debian's postfix (SMTP) and dovecot (IMAP) where they are missing and starts them on
# loopback: mail to <user>@localhost goes to ~/Maildir, and IMAP on localhost:143 reads it with the
# system user's password (plain text, no TLS). Creates the user "ticket" (password "ticket").
set -euo pipefail
if ! command -v postfix >/dev/null || ! command -v dovecot >/dev/null; then
  echo "postfix postfix/main_mailer_type select Local only" | debconf-set-selections
  echo "postfix postfix/mailname string localhost" | debconf-set-selections
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postfix dovecot-imapd >/dev/null
fi
postconf -e inet_interfaces=loopback-only mydestination=localhost home_mailbox=Maildir/ \
  smtpd_tls_security_level=none smtp_tls_security_level=none
cat > /etc/dovecot/conf.d/99-ticketsystem.conf <<'CONF'
listen = 127.0.0.1
mail_location = maildir:~/Maildir
disable_plaintext_auth = no
ssl = no
CONF
id ticket >/dev/null 2>&1 || useradd -m ticket
echo "ticket:ticket" | chpasswd
postfix status >/dev/null 2>&1 || postfix start
pgrep -x dovecot >/dev/null || dovecot
