#!/bin/sh
# Starts the test POP3 server (Dovecot) on 127.0.0.1:110, each mailbox a fresh copy of
# tests/mailbox: login "test" for the OSPOP3 tests and tries, "web" for the web tests, password
# "secret". "scripts/dovecot.sh stop" stops it. Needs root, as port 110 does.
set -e
DIR=/tmp/pop3aspnet-dovecot
[ -f $DIR/dovecot.conf ] && doveadm -c $DIR/dovecot.conf stop 2>/dev/null || true
[ "$1" = stop ] && exit 0
rm -rf $DIR
mkdir -p $DIR/run $DIR/state
cat > $DIR/dovecot.conf <<CONF
protocols = pop3
listen = 127.0.0.1
base_dir = $DIR/run
state_dir = $DIR/state
log_path = $DIR/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain
first_valid_uid = 1
passdb {
  driver = passwd-file
  args = $DIR/users
}
userdb {
  driver = static
  args = uid=dovecot gid=dovecot home=$DIR/mail/%u
}
mail_location = maildir:~/Maildir
CONF
for user in test web; do
  echo "$user:{PLAIN}secret" >> $DIR/users
  mkdir -p $DIR/mail/$user/Maildir/new $DIR/mail/$user/Maildir/cur $DIR/mail/$user/Maildir/tmp
  cp "$(dirname "$0")"/../tests/mailbox/* $DIR/mail/$user/Maildir/new/
done
chown -R dovecot:dovecot $DIR/mail
dovecot -c $DIR/dovecot.conf
