#!/usr/bin/env bash
# SFTP test server: Debian's openssh-server (sshd, internal-sftp) on 127.0.0.1, own config and
# host keys (ed25519, rsa), password authentication for a local user.
# usage (root): sftp.sh start|stop
set -euo pipefail
DIR=${SFTP_DIR:-/srv/sftp-test}
PORT=${SFTP_PORT:-2222}
USER_=${SFTP_USER:-sftpuser}
PASS=${SFTP_PASS:-sftppass}
CONF=$DIR/sshd_config
PID=$DIR/sshd.pid

stop() {
  local p
  p=$(cat "$PID" 2>/dev/null || true)
  if [ -n "$p" ] && kill -0 "$p" 2>/dev/null; then
    kill "$p" || true
    for _ in $(seq 50); do kill -0 "$p" 2>/dev/null || break; sleep 0.1; done
  fi
  rm -f "$PID"
}

start() {
  [ -x /usr/sbin/sshd ] || {
    apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq openssh-server >/dev/null; }
  stop
  mkdir -p "$DIR" /run/sshd
  for t in ed25519 rsa; do
    [ -s "$DIR/ssh_host_${t}_key" ] || ssh-keygen -q -t "$t" -N "" -f "$DIR/ssh_host_${t}_key"
  done
  id "$USER_" >/dev/null 2>&1 || useradd -m -s /bin/bash "$USER_"
  echo "$USER_:$PASS" | chpasswd
  cat > "$CONF" <<EOF
ListenAddress 127.0.0.1
Port $PORT
HostKey $DIR/ssh_host_ed25519_key
HostKey $DIR/ssh_host_rsa_key
PidFile $PID
UsePAM no
PasswordAuthentication yes
KbdInteractiveAuthentication no
PermitRootLogin no
Subsystem sftp internal-sftp
EOF
  /usr/sbin/sshd -f "$CONF" -E "$DIR/sshd.log"
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && return 0; sleep 0.1; done
  echo "sshd did not come up; see $DIR/sshd.log" >&2; return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
