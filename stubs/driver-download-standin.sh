#!/usr/bin/env bash
# Stand-in for the vendor's driver download server, which can't be reached here: a small HTTPS
# server with a local certificate that serves a stand-in package at the companion's download
# address, so C7000DriverInstaller.DownloadAndRunAsync downloads from this machine. The package is
# not the vendor's, so the pinned SHA-256 check refuses it, as it must.
#   start: makes the certificate, points the vendor host's name at 127.0.0.1 in /etc/hosts, lets
#          Mono trust the certificate (cert-sync --user) and starts the server on port 443
#          (inside network namespace $NETNS when set, e.g. NETNS=elbera for start-companion.sh).
#   stop:  stops the server and undoes the hosts line and the trust.
# Needs root.
set -euo pipefail
state=/tmp/elbera-driver-standin
host=torvonex.com
marker="# elbera-driver-standin"
trust="$HOME/.config/.mono/new-certs/Trust"

stop() {
    [ -f "$state/pid" ] && kill "$(cat "$state/pid")" 2>/dev/null || true
    if grep -q "$marker" /etc/hosts; then
        grep -v "$marker" /etc/hosts > "$state/hosts" || true
        cat "$state/hosts" > /etc/hosts
    fi
    if [ -f "$state/trusted" ]; then
        while read -r file; do rm -f "$trust/$file"; done < "$state/trusted"
    fi
    rm -rf "$state"
}

case "${1:-}" in
start)
    stop
    package="$state/www/content/Files"
    mkdir -p "$package/C700C7000_utility/USB Driver"
    echo "Stand-in driver installer; the pinned SHA-256 check refuses it." > "$package/C700C7000_utility/USB Driver/SPECTROMETER_DriverInstaller_V1.2.0.0A.exe"
    (cd "$package" && python3 -m zipfile -c C700C7000_utility_win_ja_v3_01_00A.zip C700C7000_utility)
    openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj "/CN=$host" -addext "subjectAltName=DNS:$host" \
        -keyout "$state/key.pem" -out "$state/cert.pem" 2>/dev/null
    mkdir -p "$trust"
    ls "$trust" > "$state/before"
    cert-sync --quiet --user "$state/cert.pem" >/dev/null
    ls "$trust" | grep -vxFf "$state/before" > "$state/trusted" || true
    echo "127.0.0.1 $host $marker" >> /etc/hosts
    ${NETNS:+ip netns exec "$NETNS"} python3 - "$state" >/dev/null 2>&1 <<'PY' &
import http.server, os, ssl, sys
state = sys.argv[1]
os.chdir(os.path.join(state, "www"))
server = http.server.HTTPServer(("127.0.0.1", 443), http.server.SimpleHTTPRequestHandler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(os.path.join(state, "cert.pem"), os.path.join(state, "key.pem"))
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
PY
    echo $! > "$state/pid"
    sleep 1
    echo "Driver download stand-in serving https://$host/ on 127.0.0.1:443${NETNS:+ in namespace $NETNS}"
    ;;
stop)
    stop
    ;;
*)
    echo "usage: $0 start|stop" >&2
    exit 2
    ;;
esac
