#!/usr/bin/env bash
# Starts Debian's dovecot (the real POP3 server) on 127.0.0.1 for MailToDB: POP3 on 110, POP3S on 995
# with a self-signed certificate for localhost that Mono is made to trust. Run as root.
# User mailtodb, password mailtodb (as in src/MailtoDB.INI); deliver a mail by writing it into $DIR/Maildir/new/.
set -e
DIR=/tmp/mailtodb-pop3
mkdir -p "$DIR/Maildir/new" "$DIR/Maildir/cur" "$DIR/Maildir/tmp"
chown -R mail:mail "$DIR/Maildir"
if [ ! -f "$DIR/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
    -keyout "$DIR/key.pem" -out "$DIR/cert.pem" 2>/dev/null
  cp "$DIR/cert.pem" /usr/local/share/ca-certificates/mailtodb-pop3.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
echo "mailtodb:{PLAIN}mailtodb" > "$DIR/passwd"
cat > "$DIR/dovecot.conf" <<CONF
protocols = pop3
listen = 127.0.0.1
base_dir = $DIR/run
log_path = $DIR/dovecot.log
ssl = yes
ssl_cert = <$DIR/cert.pem
ssl_key = <$DIR/key.pem
disable_plaintext_auth = no
first_valid_uid = 8
passdb {
  driver = passwd-file
  args = $DIR/passwd
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$DIR
}
mail_location = maildir:$DIR/Maildir
service pop3-login {
  inet_listener pop3 {
    port = 110
  }
  inet_listener pop3s {
    port = 995
    ssl = yes
  }
}
CONF
dovecot -c "$DIR/dovecot.conf" stop 2>/dev/null && sleep 1 || true
nohup dovecot -F -c "$DIR/dovecot.conf" >"$DIR/dovecot.out" 2>&1 &
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/110) 2>/dev/null && exit 0; sleep 0.2; done
cat "$DIR/dovecot.out" "$DIR/dovecot.log" >&2; exit 1
