#!/usr/bin/env bash
# Starts the SMTP stand-in (server.py) in the background on localhost:PORT (default 2525),
# keeping received mail in DIR/mail (default ~/.local/share/talreno-smtp). On first use it makes
# a local certificate authority and a server certificate for "localhost" in DIR, and trusts the
# authority for this user's Mono, so the program's STARTTLS check passes. Prints the server's pid.
set -euo pipefail
port="${1:-2525}"
dir="${2:-$HOME/.local/share/talreno-smtp}"
here="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$dir"
cd "$dir"
if [ ! -f cert.pem ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.pem -days 3650 -subj "/CN=TALRENO local mail CA $(date +%s%N)" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -keyout key.pem -out server.csr -subj "/CN=localhost" 2>/dev/null
    printf 'subjectAltName=DNS:localhost\nextendedKeyUsage=serverAuth\n' > server.ext
    openssl x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -out cert.pem -days 3650 -extfile server.ext 2>/dev/null
fi
cert-sync --quiet --user ca.pem >/dev/null
/usr/bin/python3 "$here/server.py" "$port" "$dir/mail" cert.pem key.pem > server.log 2>&1 &
pid=$!
for _ in $(seq 1 50); do
    grep -q listening server.log 2>/dev/null && break
    kill -0 "$pid" 2>/dev/null || { cat server.log; exit 1; }
    sleep 0.1
done
echo "$pid"
