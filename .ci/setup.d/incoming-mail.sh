# Incoming mail jobs: the POP3 server QueryPOP3 reads (app settings POP3Server/POP3Port/POP3User/POP3Pass):
# Debian's dovecot, POP3 only, on 127.0.0.1:1110, user pm7 with password pw7, its mailbox the Maildir
# /var/tmp/incoming-mail-pop3/Maildir (drop a mail file into Maildir/new to deliver it). Sourced by .ci/run;
# also runs alone (bash .ci/setup.d/incoming-mail.sh). Starts the server unless it runs already.
command -v need >/dev/null 2>&1 || need() { dpkg -s "$@" >/dev/null 2>&1 || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "$@" >/dev/null; }; }
need dovecot-pop3d
pop3_home=/var/tmp/incoming-mail-pop3
mkdir -p "$pop3_home/Maildir/new" "$pop3_home/Maildir/cur" "$pop3_home/Maildir/tmp"
chown -R mail:mail "$pop3_home/Maildir"
echo "pm7:{PLAIN}pw7" > "$pop3_home/users"
cat > "$pop3_home/dovecot.conf" <<CONF
protocols = pop3
listen = 127.0.0.1
base_dir = $pop3_home/run
state_dir = $pop3_home/state
log_path = $pop3_home/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain
first_valid_uid = 8
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $pop3_home/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$pop3_home
}
mail_location = maildir:$pop3_home/Maildir
pop3_uidl_format = %08Xu%08Xv
service pop3-login {
  inet_listener pop3 {
    address = 127.0.0.1
    port = 1110
  }
}
CONF
if ! { [ -f "$pop3_home/run/master.pid" ] && kill -0 "$(cat "$pop3_home/run/master.pid")" 2>/dev/null; }; then
  mkdir -p "$pop3_home/state"
  dovecot -c "$pop3_home/dovecot.conf"
fi
