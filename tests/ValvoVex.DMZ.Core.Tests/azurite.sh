#!/usr/bin/env bash
# Azurite (npm) as the Azure Blob server of the 026/032 tests. The code builds its storage client from
# an account name and key only, so the client goes to https://<account>.blob.core.windows.net: here
# that host name maps to 127.0.0.1 (/etc/hosts), Azurite answers on 127.0.0.1:443 with a self-signed
# certificate for it that Mono trusts, takes the account from the host name (product-style URLs), and
# knows the test account and its key (AZURITE_ACCOUNTS). Idempotent, as root.
set -euo pipefail
ACCOUNT=vvblobtest
ACCOUNT_KEY='JElKXpMo4LSQoqW7npfDp1SRoIkyOaIJ+KluHw6xk4I='
HOST="$ACCOUNT.blob.core.windows.net"
DIR=/opt/azurite
BIN="$DIR/node_modules/.bin/azurite-blob"

if [ ! -x "$BIN" ]; then
  mkdir -p "$DIR"
  npm install --prefix "$DIR" --no-audit --no-fund --loglevel=error azurite@3.37.0 >/dev/null
fi

if [ ! -f "$DIR/cert/blob.crt" ]; then
  mkdir -p "$DIR/cert"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=$HOST" \
    -addext "subjectAltName=DNS:$HOST" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$DIR/cert/blob.key" -out "$DIR/cert/blob.crt" 2>/dev/null
fi

grep -qE "^127\.0\.0\.1[[:space:]]+$HOST\$" /etc/hosts || echo "127.0.0.1 $HOST" >> /etc/hosts

# Trusted system-wide; update-ca-certificates hands the bundle on to Mono's trust stores (cert-sync).
if [ ! -f /usr/local/share/ca-certificates/$HOST.crt ] || ! cmp -s "$DIR/cert/blob.crt" /usr/local/share/ca-certificates/$HOST.crt; then
  cp "$DIR/cert/blob.crt" /usr/local/share/ca-certificates/$HOST.crt
  update-ca-certificates >/dev/null 2>&1
fi

if ! (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null; then
  AZURITE_ACCOUNTS="$ACCOUNT:$ACCOUNT_KEY" setsid nohup "$BIN" --blobHost 127.0.0.1 --blobPort 443 \
    --cert "$DIR/cert/blob.crt" --key "$DIR/cert/blob.key" --loose --skipApiVersionCheck \
    --disableTelemetry --inMemoryPersistence --silent >"$DIR/azurite.log" 2>&1 < /dev/null &
  for i in $(seq 1 30); do
    (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && break
    sleep 1
  done
fi
(exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null
