#!/bin/bash
# Stand-in for the mail account's IMAP server: a private Dovecot on 127.0.0.1 with one user, alice (password
# alicepw), and a Maildir where a file renamed into DIR/mail/alice/Maildir/new is a new message.
# Usage: imapserver.sh DIR [PORT] starts it and prints its port (a free one if none is given);
#        imapserver.sh DIR stop stops it.
set -e
mkdir -p "$1"
dir=$(cd "$1" && pwd)
if [ "$2" = stop ]; then
    kill -TERM -- -"$(cat "$dir/run/master.pid")"
    exit
fi
port=${2:-$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')}
maildir=$dir/mail/alice/Maildir
mkdir -p "$dir/run" "$maildir/cur" "$maildir/new" "$maildir/tmp"
chown -R 65534:65534 "$dir/mail"
echo 'alice:{PLAIN}alicepw' > "$dir/passwd"
cat > "$dir/dovecot.conf" <<CONF
base_dir = $dir/run
state_dir = $dir/run
log_path = $dir/dovecot.log
instance_name = imap-$port
protocols = imap
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
auth_failure_delay = 0
mail_location = maildir:~/Maildir
mail_uid = 65534
mail_gid = 65534
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $dir/passwd
}
userdb {
  driver = static
  args = home=$dir/mail/%u
}
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = $port
  }
}
service anvil {
  unix_listener anvil-auth-penalty {
    mode = 0
  }
}
CONF
dovecot -c "$dir/dovecot.conf"
echo "$port"
