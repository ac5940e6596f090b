#!/usr/bin/env bash
# Stand-in for Azure blob storage: Azurite serving https://devstoreaccount1.blob.core.windows.net
# on 127.0.0.1:443, with a certificate made here and trusted. Starts it when nothing listens there yet.
set -euo pipefail
host=devstoreaccount1.blob.core.windows.net
(exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && exit 0
grep -q " $host" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts
command -v azurite-blob >/dev/null || npm install -g azurite@3.35.0
dir=$(dirname "$0")/.storage
mkdir -p "$dir"
# Each certificate gets its own subject: Mono's cert-sync drops a new one that replaces another of the same subject.
[ -f "$dir/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=$host/O=stub $(date +%s%N)" \
  -addext "subjectAltName=DNS:$host" -keyout "$dir/key.pem" -out "$dir/cert.pem"
trusted=/usr/local/share/ca-certificates/azurite-stub.crt
cmp -s "$dir/cert.pem" $trusted || { cp "$dir/cert.pem" $trusted; update-ca-certificates; }
setsid azurite-blob --blobHost 127.0.0.1 --blobPort 443 --cert "$dir/cert.pem" --key "$dir/key.pem" --inMemoryPersistence \
  --skipApiVersionCheck --loose --disableTelemetry > "$dir/azurite.log" 2>&1 < /dev/null &
for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && exit 0; sleep 1; done
cat "$dir/azurite.log"; exit 1
