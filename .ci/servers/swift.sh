#!/usr/bin/env bash
# Swift test server: Debian's OpenStack Swift on 127.0.0.1, own config folder, rings of one device,
# proxy with tempauth (user test:tester, key testing), slo/dlo; memcached holds the tempauth tokens.
# usage (root): swift.sh start|stop
set -euo pipefail
DIR=${SWIFT_DIR:-/srv/swift-ci}
PORT=${SWIFT_PORT:-8080}
ACCOUNT=${SWIFT_ACCOUNT:-test}
USER_=${SWIFT_USER:-tester}
KEY=${SWIFT_KEY:-testing}
MEMCACHE_PORT=${SWIFT_MEMCACHE_PORT:-11211}
SERVERS="account container object proxy"

stop() {
  local f p
  for f in "$DIR"/run/*.pid; do
    [ -e "$f" ] || continue
    p=$(cat "$f" 2>/dev/null || true)
    if [ -n "$p" ] && kill -0 "$p" 2>/dev/null; then
      kill "$p" || true
      for _ in $(seq 50); do kill -0 "$p" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$f"
  done
}

server_conf() { # name port
  cat > "$DIR/$1-server.conf" <<EOF
[DEFAULT]
bind_ip = 127.0.0.1
bind_port = $2
workers = 1
user = swift
swift_dir = $DIR
devices = $DIR/node
mount_check = false
recon_cache_path = $DIR/cache
log_name = $1-server

[pipeline:main]
pipeline = $1-server

[app:$1-server]
use = egg:swift#$1
EOF
}

start() {
  command -v swift-proxy-server >/dev/null && command -v swift-object-server >/dev/null \
    && command -v memcached >/dev/null || {
    apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq \
      swift swift-proxy swift-account swift-container swift-object memcached >/dev/null; }
  stop
  id swift >/dev/null 2>&1 || useradd -r -M -d "$DIR" -s /usr/sbin/nologin swift
  rm -rf "$DIR/node" "$DIR"/*.builder "$DIR"/*.ring.gz "$DIR/backups"
  mkdir -p "$DIR/node/d1" "$DIR/cache" "$DIR/run" "$DIR/log"
  cat > "$DIR/swift.conf" <<EOF
[swift-hash]
swift_hash_path_prefix = ci-prefix
swift_hash_path_suffix = ci-suffix

[storage-policy:0]
name = Policy-0
default = yes
EOF
  local r
  for r in account:6202 container:6201 object:6200; do
    swift-ring-builder "$DIR/${r%%:*}.builder" create 6 1 1 >/dev/null
    swift-ring-builder "$DIR/${r%%:*}.builder" add "r1z1-127.0.0.1:${r##*:}/d1" 100 >/dev/null
    swift-ring-builder "$DIR/${r%%:*}.builder" rebalance >/dev/null || true
    server_conf "${r%%:*}" "${r##*:}"
  done
  cat > "$DIR/proxy-server.conf" <<EOF
[DEFAULT]
bind_ip = 127.0.0.1
bind_port = $PORT
workers = 1
user = swift
swift_dir = $DIR
log_name = proxy-server

[pipeline:main]
pipeline = catch_errors gatekeeper healthcheck proxy-logging cache listing_formats bulk tempauth copy slo dlo proxy-logging proxy-server

[app:proxy-server]
use = egg:swift#proxy
allow_account_management = true
account_autocreate = true

[filter:tempauth]
use = egg:swift#tempauth
user_${ACCOUNT}_${USER_} = $KEY .admin

[filter:cache]
use = egg:swift#memcache
memcache_servers = 127.0.0.1:$MEMCACHE_PORT

[filter:catch_errors]
use = egg:swift#catch_errors

[filter:gatekeeper]
use = egg:swift#gatekeeper

[filter:healthcheck]
use = egg:swift#healthcheck

[filter:proxy-logging]
use = egg:swift#proxy_logging

[filter:listing_formats]
use = egg:swift#listing_formats

[filter:bulk]
use = egg:swift#bulk

[filter:copy]
use = egg:swift#copy

[filter:slo]
use = egg:swift#slo

[filter:dlo]
use = egg:swift#dlo
EOF
  chown -R swift: "$DIR"
  memcached -u swift -l 127.0.0.1 -p "$MEMCACHE_PORT" -U 0 >"$DIR/log/memcached.log" 2>&1 &
  echo $! > "$DIR/run/memcached.pid"
  for r in $SERVERS; do
    setsid "swift-$r-server" "$DIR/$r-server.conf" >"$DIR/log/$r.log" 2>&1 &
    echo $! > "$DIR/run/$r.pid"
  done
  for _ in $(seq 100); do
    curl -sf "http://127.0.0.1:$PORT/healthcheck" >/dev/null && \
      curl -sf -o /dev/null -H "X-Auth-User: $ACCOUNT:$USER_" -H "X-Auth-Key: $KEY" \
        "http://127.0.0.1:$PORT/auth/v1.0" && return 0
    sleep 0.2
  done
  echo "swift did not start; see $DIR/log" >&2
  return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
