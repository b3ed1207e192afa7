#!/usr/bin/env bash
# Stands in for the abuse and bounce mailboxes of the helper (067): a private Debian dovecot-pop3d
# on 127.0.0.1:110 with plaintext login over loopback and two users with fixed passwords,
# abuse/abuse and bounce/bounce. Their mailboxes are the maildirs $SPREAD_RUN/pop3/<user>/.
# bash stubs/Pop3/pop3.sh start|stop
set -uo pipefail
dir=${SPREAD_RUN:-/tmp/spread-run}/pop3
if [ "${1:-}" = stop ]; then
  pid=$(cat "$dir/run/master.pid" 2>/dev/null) && kill "$pid" 2>/dev/null
  for _ in $(seq 1 25); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  exit 0
fi
mkdir -p "$dir/run" "$dir/state" "$dir"/{abuse,bounce}/{cur,new,tmp}
chown -R mail:mail "$dir/abuse" "$dir/bounce"   # dovecot serves no mail as root
printf 'abuse:{PLAIN}abuse\nbounce:{PLAIN}bounce\n' >"$dir/users"
cat >"$dir/dovecot.conf" <<CONF
base_dir = $dir/run
state_dir = $dir/state
log_path = $dir/dovecot.log
protocols = pop3
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = 1
mail_location = maildir:$dir/%u
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = $dir/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$dir/%u
}
service pop3-login {
  inet_listener pop3 {
    address = 127.0.0.1
    port = 110
  }
}
CONF
exec /usr/sbin/dovecot -c "$dir/dovecot.conf"
