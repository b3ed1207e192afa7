#!/usr/bin/env bash
# Starts Spread on this machine: the database (MariaDB behind the SQL Server stand-in), the SMTP
# server (mail kept in $SPREAD_RUN/mail), and the four sites on the web host stand-in:
# admin http://127.0.0.1/, subscription :8081, tracking :8082, web service :8083.
# "bash start.sh stop" stops them again. Build first: dotnet build Spread.sln
set -uo pipefail
cd "$(dirname "$0")"
root=$(pwd)
export SPREAD_RUN=${SPREAD_RUN:-/tmp/spread-run} MONO_IOMAP=all PATH="$root/stubs:$PATH"
mkdir -p "$SPREAD_RUN"/mail/{cur,new,tmp}
port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
stop() { [ -f "$SPREAD_RUN/$1.pid" ] && kill "$(cat "$SPREAD_RUN/$1.pid")" 2>/dev/null; rm -f "$SPREAD_RUN/$1.pid"; }
wait_port() { for _ in $(seq 1 120); do port_open "$1" && return 0; sleep 0.5; done; echo "port $1 did not open" >&2; return 1; }
if [ "${1:-}" = stop ]; then
  for s in admin subscription tracking service smtp; do stop "$s"; done
  bash stubs/Pop3/pop3.sh stop
  bash stubs/SqlServer/db.sh stop
  exit 0
fi
# What already answers on its port is left running.
# Mono's file watchers (one per watched folder, more after each restart of a site) need more
# inotify instances than Debian's default 128.
sysctl -qw fs.inotify.max_user_instances=1024 2>/dev/null
port_open 1433 || bash stubs/SqlServer/db.sh start || exit 1
port_open 2525 || { /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$SPREAD_RUN/mail" >"$SPREAD_RUN/smtp.log" 2>&1 &
echo $! >"$SPREAD_RUN/smtp.pid"; }
port_open 110 || bash stubs/Pop3/pop3.sh start || exit 1   # the helper's abuse and bounce mailboxes
for site in admin:80 subscription:8081 tracking:8082 service:8083; do
  name=${site%%:*}; port=${site##*:}
  port_open "$port" && continue
  mono stubs/WebHost/bin/Debug/net48/WebHost.exe "web/$name" "$port" >"$SPREAD_RUN/$name.log" 2>&1 &
  echo $! >"$SPREAD_RUN/$name.pid"
done
for port in 2525 80 8081 8082 8083; do wait_port "$port" || exit 1; done
echo "Spread is up: http://127.0.0.1/desktopDefault.aspx (sign in as admin@spread.local / admin)"
