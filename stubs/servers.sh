#!/usr/bin/env bash
# Starts/stops the stand-ins for the cloud + update servers (stubs/servers/server.py, HTTPS on
# 127.0.0.1:443 for app.datacloud.example and app.updates.example) and the SMTP server
# (stubs/servers/smtp_server.py, 127.0.0.1:2525). Run as root.
#   bash stubs/servers.sh start|stop      env: STUB_STATE (default /tmp/nios-stubs), SEED (seed file)
# start: local CA trusted by the system and Mono, /etc/hosts entry, fresh state (cloud store, mail,
# offered update package DAEMONN4V2_<n>.zip with the stand-in installer), servers in the background.
set -eu
HERE=$(cd "$(dirname "$0")" && pwd)
export STUB_STATE=${STUB_STATE:-/tmp/nios-stubs}
export SEED=${SEED:-$HERE/servers/seed.json}
PY=/usr/bin/python3
NAMES="app.datacloud.example app.updates.example"

stop() {
  for p in server smtp_server; do
    f=$STUB_STATE/$p.pid
    if [ -f "$f" ]; then
      pid=$(cat "$f")
      if grep -q "$p.py" "/proc/$pid/cmdline" 2>/dev/null; then
        kill "$pid"
        while [ -e "/proc/$pid" ]; do sleep 0.1; done
      fi
      rm -f "$f"
    fi
  done
}

certs() {
  mkdir -p "$STUB_STATE"
  cd "$STUB_STATE"
  if [ ! -f server.crt ] || ! cmp -s ca.crt /usr/local/share/ca-certificates/nios-stubs-ca.crt; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Local stand-in CA" \
      -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
      -keyout ca.key -out ca.crt 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=app.datacloud.example" -keyout server.key -out server.csr 2>/dev/null
    printf 'subjectAltName=DNS:app.datacloud.example,DNS:app.updates.example,DNS:localhost,IP:127.0.0.1\nextendedKeyUsage=serverAuth\n' > server.ext
    openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile server.ext -out server.crt 2>/dev/null
    cp ca.crt /usr/local/share/ca-certificates/nios-stubs-ca.crt
    update-ca-certificates >/dev/null 2>&1
    cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
  fi
  cd - >/dev/null
  grep -q "app.datacloud.example" /etc/hosts || echo "127.0.0.1 $NAMES" >> /etc/hosts
}

package() {
  # The offered update: the stand-in installer zipped as DAEMONN4V2_<n>.zip, n as the daemon's
  # SistemaNumeroVersione makes it from the version (1.0.1.0 -> 1000001000).
  local proj=$HERE/UpdateInstaller exe=$HERE/UpdateInstaller/bin/Debug/net48/DAEMONN4V2_update.exe
  mkdir -p "$STUB_STATE/updates"
  if [ ! -f "$exe" ] || [ "$proj/Program.vb" -nt "$exe" ] || [ "$proj/UpdateInstaller.vbproj" -nt "$exe" ]; then
    dotnet build "$proj/UpdateInstaller.vbproj" -v q -nologo >/dev/null
  fi
  local n
  n=$(sed -n 's:.*<Version>\(.*\)</Version>.*:\1:p' "$proj/UpdateInstaller.vbproj" | awk -F. '{printf "%d%03d%03d%03d", $1, $2, $3, $4}')
  "$PY" -c 'import sys, zipfile; zipfile.ZipFile(sys.argv[1], "w", zipfile.ZIP_DEFLATED).write(sys.argv[2], "DAEMONN4V2_update.exe")' \
    "$STUB_STATE/updates/DAEMONN4V2_$n.zip" "$exe"
}

start() {
  stop
  certs
  rm -rf "$STUB_STATE/mail" "$STUB_STATE/updates"
  package
  for p in server smtp_server; do
    setsid "$PY" "$HERE/servers/$p.py" > "$STUB_STATE/$p.log" 2>&1 < /dev/null &
    echo $! > "$STUB_STATE/$p.pid"
  done
  for port in 443 2525; do
    for i in $(seq 100); do
      (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
      [ "$i" = 100 ] && { echo "stand-in on port $port did not start, see $STUB_STATE/*.log" >&2; exit 1; }
      sleep 0.1
    done
  done
  echo "stand-ins running: https://{${NAMES// /,}}:443, smtp 127.0.0.1:2525, state $STUB_STATE"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
