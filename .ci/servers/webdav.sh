#!/usr/bin/env bash
# WebDAV test server: Debian's apache2 with mod_dav/mod_dav_fs on 127.0.0.1, own config, a DAV
# folder behind Basic authentication (user and password in an htpasswd file), DavLockDB.
# usage: webdav.sh start|stop   (as root it installs apache2 if missing and runs as www-data;
# as a user it needs apache2 installed and runs as that user, by default under ~/.webdav-test)
# The tests read the address from WEBDAV_URL (default http://127.0.0.1:8081/dav/) and the
# credentials from WEBDAV_USER / WEBDAV_PASS.
set -euo pipefail
if [ "$(id -u)" = 0 ]; then DIR=${WEBDAV_DIR:-/srv/webdav-test}; else DIR=${WEBDAV_DIR:-$HOME/.webdav-test}; fi
PORT=${WEBDAV_PORT:-8081}
USER_=${WEBDAV_USER:-davuser}
PASS=${WEBDAV_PASS:-davpass}
CONF=$DIR/apache2.conf
PID=$DIR/run/apache2.pid
MODS=/usr/lib/apache2/modules

stop() {
  local pid
  pid=$(cat "$PID" 2>/dev/null || true)
  if [ -n "$pid" ] && kill -0 "$pid" 2>/dev/null; then
    kill "$pid" || true
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
  fi
  rm -f "$PID"
}

start() {
  if [ ! -x /usr/sbin/apache2 ] || ! command -v htpasswd >/dev/null; then
    [ "$(id -u)" = 0 ] || { echo "apache2 is not installed: run this script once as root" >&2; return 1; }
    apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq apache2 apache2-utils >/dev/null
  fi
  stop
  mkdir -p "$DIR/run" "$DIR/lock"
  rm -rf "$DIR/dav"; mkdir -p "$DIR/dav"
  htpasswd -bc "$DIR/htpasswd" "$USER_" "$PASS" 2>/dev/null
  local runas=""
  if [ "$(id -u)" = 0 ]; then
    runas="User www-data
Group www-data"
    chown -R www-data:www-data "$DIR/dav" "$DIR/lock"
  fi
  cat > "$CONF" <<EOF
ServerRoot $DIR
ServerName 127.0.0.1
Listen 127.0.0.1:$PORT
PidFile $PID
DefaultRuntimeDir $DIR/run
ErrorLog $DIR/error.log
LogLevel warn
$runas
LoadModule mpm_event_module $MODS/mod_mpm_event.so
LoadModule authn_core_module $MODS/mod_authn_core.so
LoadModule authn_file_module $MODS/mod_authn_file.so
LoadModule authz_core_module $MODS/mod_authz_core.so
LoadModule authz_user_module $MODS/mod_authz_user.so
LoadModule auth_basic_module $MODS/mod_auth_basic.so
LoadModule alias_module $MODS/mod_alias.so
LoadModule dav_module $MODS/mod_dav.so
LoadModule dav_fs_module $MODS/mod_dav_fs.so
DavLockDB $DIR/lock/DavLock
Alias /dav $DIR/dav
<Directory $DIR/dav>
  Dav On
  AuthType Basic
  AuthName "webdav-test"
  AuthUserFile $DIR/htpasswd
  Require valid-user
</Directory>
EOF
  /usr/sbin/apache2 -f "$CONF" -k start
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && return 0; sleep 0.1; done
  echo "apache2 did not come up; see $DIR/error.log" >&2; return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
