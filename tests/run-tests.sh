#!/usr/bin/env bash
# Builds both programs and runs the tests under Mono. The tests get a receiver certificate and a
# token of their own: the certificate store (XDG_CONFIG_HOME) and the logs (XDG_DATA_HOME) lie in
# a new temporary folder, so the user's own are left alone. Needs a display (xvfb-run -a).
set -euo pipefail
cd "$(dirname "$0")/.."
work="$(mktemp -d)"
trap 'rm -rf "$work"' EXIT
export XDG_CONFIG_HOME="$work/config" XDG_DATA_HOME="$work/data"
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$work/r.key" -out "$work/r.pem" -days 365 \
    -subj "/CN=FlashMemoryTransferReceiver" 2>/dev/null
openssl x509 -in "$work/r.pem" -outform der -out "$work/r.cer"
openssl pkcs12 -export -in "$work/r.pem" -inkey "$work/r.key" -out "$work/r.pfx" -passout pass:test \
    -macalg sha1 -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES
certmgr -add -c My "$work/r.cer" >/dev/null
certmgr -importKey -c -p test My "$work/r.pfx" >/dev/null
export FLASHMEMORY_TRANSFER_TOKEN="$(openssl rand -hex 32)"
dotnet test tests/FlashMemoryTransfer.Tests "$@"
