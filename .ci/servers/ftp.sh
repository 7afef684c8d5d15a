#!/usr/bin/env bash
# FTP/FTPS test server: Debian's vsftpd on 127.0.0.1, own config, a local user with a password,
# explicit TLS (AUTH TLS) allowed with a self-signed certificate made at start.
# usage (root): ftp.sh start|stop
set -euo pipefail
DIR=${FTP_DIR:-/srv/ftp-test}
PORT=${FTP_PORT:-2121}
USER_=${FTP_USER:-ftpuser}
PASS=${FTP_PASS:-ftppass}
CONF=$DIR/vsftpd.conf
PID=$DIR/vsftpd.pid

stop() {
  if [ -s "$PID" ] && kill -0 "$(cat "$PID")" 2>/dev/null; then
    kill "$(cat "$PID")" || true
    for _ in $(seq 50); do kill -0 "$(cat "$PID")" 2>/dev/null || break; sleep 0.1; done
  fi
  rm -f "$PID"
}

start() {
  command -v vsftpd >/dev/null && command -v openssl >/dev/null || {
    apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq vsftpd openssl >/dev/null; }
  stop
  local home=$DIR/home/$USER_
  mkdir -p "$DIR/empty" "$DIR/home"
  chmod 755 "$DIR/empty"
  id "$USER_" >/dev/null 2>&1 || useradd -d "$home" -s /bin/bash "$USER_"
  echo "$USER_:$PASS" | chpasswd
  rm -rf "$home"; mkdir -p "$home"; chown "$USER_:" "$home"
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=ftp-test.invalid" \
    -keyout "$DIR/key.pem" -out "$DIR/cert.pem" 2>/dev/null
  chmod 600 "$DIR/key.pem"
  cat > "$CONF" <<EOF
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=$PORT
background=NO
anonymous_enable=NO
local_enable=YES
delay_failed_login=0
write_enable=YES
chmod_enable=YES
local_umask=022
chroot_local_user=YES
allow_writeable_chroot=YES
utf8_filesystem=YES
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=40000
pasv_max_port=40100
port_enable=YES
connect_from_port_20=NO
pam_service_name=vsftpd
secure_chroot_dir=$DIR/empty
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
xferlog_enable=YES
vsftpd_log_file=$DIR/vsftpd.log
ssl_enable=YES
allow_anon_ssl=NO
force_local_logins_ssl=NO
force_local_data_ssl=NO
require_ssl_reuse=NO
strict_ssl_read_eof=NO
ssl_ciphers=HIGH
rsa_cert_file=$DIR/cert.pem
rsa_private_key_file=$DIR/key.pem
EOF
  setsid vsftpd "$CONF" </dev/null >>"$DIR/vsftpd.out" 2>&1 &
  echo $! > "$PID"
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && return 0; sleep 0.1; done
  echo "vsftpd did not come up; see $DIR/vsftpd.out" >&2; return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
