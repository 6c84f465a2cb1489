#!/usr/bin/env bash
# For a try of the service by hand: real servers on 127.0.0.1 standing in for the provider's POP3
# mailbox (Debian's dovecot-pop3d, port 11110), the internal mail server (python3-aiosmtpd, port 2525)
# and the smart host (python3-aiosmtpd, port 2526). The SMTP servers print every message they get.
# Usage: start.sh <folder>   (needs: apt-get install -y dovecot-pop3d python3-aiosmtpd; run as root)
# The mailbox user is "u1", password "pw1"; put mail files into <folder>/home/u1/Maildir/new.
set -euo pipefail
DIR=$(realpath "${1:?folder}")
mkdir -p "$DIR/run" "$DIR/home/u1/Maildir/"{new,cur,tmp}
echo "u1:{PLAIN}pw1" > "$DIR/users"
chown -R mail:mail "$DIR/home"
cat > "$DIR/dovecot.conf" <<CONF
protocols = pop3
listen = 127.0.0.1
base_dir = $DIR/run
log_path = $DIR/dovecot.log
ssl = no
disable_plaintext_auth = no
passdb {
  driver = passwd-file
  args = $DIR/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$DIR/home/%u
}
first_valid_uid = 1
mail_location = maildir:~/Maildir
service pop3-login {
  inet_listener pop3 {
    port = 11110
  }
}
CONF
dovecot -c "$DIR/dovecot.conf"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 > "$DIR/internal-mail-server.txt" 2>&1 &
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2526 > "$DIR/smart-host.txt" 2>&1 &
echo "POP3 127.0.0.1:11110 (u1/pw1), internal mail server 127.0.0.1:2525, smart host 127.0.0.1:2526; logs in $DIR"
