#!/usr/bin/env bash
# IMAP test server: Debian's dovecot-imapd on 127.0.0.1, own config, passwd-file user, seeded Maildir (a mailbox name with quotes among them); "/" as the hierarchy separator, as ImapFs maps paths.
# usage (root): imap.sh start|stop
set -euo pipefail
DIR=${IMAP_DIR:-/srv/imap-test}
PORT=${IMAP_PORT:-1143}
USER_=${IMAP_USER:-imapuser}
PASS=${IMAP_PASS:-imappass}
CONF=$DIR/dovecot.conf
OWNER=imapmail

stop() {
  if [ -f "$CONF" ] && [ -s "$DIR/run/master.pid" ] && kill -0 "$(cat "$DIR/run/master.pid")" 2>/dev/null; then
    dovecot -c "$CONF" stop || true
    for _ in $(seq 50); do kill -0 "$(cat "$DIR/run/master.pid" 2>/dev/null)" 2>/dev/null || break; sleep 0.1; done
  fi
}

msg() { # file date subject body: a message with CRLF line ends, as the server hands it out
  printf 'From: Sender <sender@example.org>\r\nTo: %s@localhost\r\nSubject: %s\r\nDate: %s\r\nMessage-ID: <%s@localhost>\r\n\r\n%s\r\n' \
    "$USER_" "$3" "$2" "$(basename "$1" | cut -d. -f1)" "$4" > "$1"
}

start() {
  dpkg -s dovecot-imapd >/dev/null 2>&1 || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq dovecot-imapd >/dev/null; }
  id "$OWNER" >/dev/null 2>&1 || useradd --system --no-create-home --shell /usr/sbin/nologin "$OWNER"
  stop
  local uid gid home=$DIR/home/$USER_ md
  uid=$(id -u "$OWNER"); gid=$(id -g "$OWNER")
  rm -rf "$DIR/home"
  mkdir -p "$DIR/run" "$home"
  md=$home/Maildir
  mkdir -p "$md"/{cur,new,tmp} "$md/.Entw&APw-rfe &- Co"/{cur,new,tmp}
  mkdir -p "$md/.Archiv"/{cur,new,tmp} "$md/.Archiv.2023"/{cur,new,tmp} "$md/.Say \"Hi\""/{cur,new,tmp}
  touch "$md/.Entw&APw-rfe &- Co/maildirfolder" "$md/.Archiv/maildirfolder" "$md/.Archiv.2023/maildirfolder" "$md/.Say \"Hi\"/maildirfolder"
  msg "$md/cur/1700000001.M1P1.localhost:2," "Tue, 14 Nov 2023 10:15:00 +0000" "Hello" "First message."
  msg "$md/cur/1700000002.M2P1.localhost:2," "Wed, 15 Nov 2023 08:00:00 +0000" "Second" "Second message, a little longer than the first."
  msg "$md/.Entw&APw-rfe &- Co/cur/1700000003.M3P1.localhost:2," "Thu, 16 Nov 2023 12:30:00 +0000" "Entwurf" "Draft."
  msg "$md/.Archiv/cur/1700000004.M4P1.localhost:2," "Fri, 17 Nov 2023 09:00:00 +0000" "Archived" "Kept."
  msg "$md/.Archiv.2023/cur/1700000005.M5P1.localhost:2," "Sat, 18 Nov 2023 09:00:00 +0000" "Nested" "Kept a level deeper."
  msg "$md/.Say \"Hi\"/cur/1700000006.M6P1.localhost:2," "Sun, 19 Nov 2023 09:00:00 +0000" "Quoted" "Kept in a mailbox whose name has quotes."
  chown -R "$uid:$gid" "$DIR/home"
  printf '%s:{PLAIN}%s:%s:%s::%s::\n' "$USER_" "$PASS" "$uid" "$gid" "$home" > "$DIR/users"
  chmod 640 "$DIR/users"; chgrp dovecot "$DIR/users"
  cat > "$CONF" <<EOF
protocols = imap
listen = 127.0.0.1
base_dir = $DIR/run
state_dir = $DIR/state
log_path = $DIR/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = $uid
last_valid_uid = $uid
mail_location = maildir:~/Maildir
namespace inbox {
  inbox = yes
  separator = /
}
passdb {
  driver = passwd-file
  args = scheme=PLAIN $DIR/users
}
userdb {
  driver = passwd-file
  args = $DIR/users
}
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = $PORT
  }
  inet_listener imaps {
    port = 0
  }
}
EOF
  mkdir -p "$DIR/state"
  dovecot -c "$CONF"
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && return 0; sleep 0.1; done
  echo "dovecot did not come up; see $DIR/dovecot.log" >&2; return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
