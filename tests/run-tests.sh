#!/usr/bin/env bash
# Builds both programs and runs the tests under Mono. The tests get a receiver certificate and a
# token of their own: the certificate store (XDG_CONFIG_HOME) and the logs (XDG_DATA_HOME) lie in
# a new temporary folder, so the user's own are left alone. Needs a display (xvfb-run -a).
set -euo pipefail
cd "$(dirname "$0")/.."
work="$(mktemp -d)"
trap 'rm -rf "$work"' EXIT
export XDG_CONFIG_HOME="$work/config" XDG_DATA_HOME="$work/data"
# Mono drops a private key one of whose parts is a byte shorter than its full size (a leading zero
# byte, about one key in thirty); such a key is made again.
short_part() {
    openssl rsa -in "$1" -outform der -traditional 2>/dev/null | openssl asn1parse -inform der |
        awk 'NR >= 5 { sub(/.*l= */, ""); if ($1 + 0 < (NR == 5 ? 256 : 128)) short = 1 } END { exit !short }'
}
# r: the receiver's certificate, put in the store. i: one of the same name that is not pinned.
for c in r i; do
    while [ ! -f "$work/$c.key" ] || short_part "$work/$c.key"; do
        openssl req -x509 -newkey rsa:2048 -nodes -keyout "$work/$c.key" -out "$work/$c.pem" -days 365 \
            -subj "/CN=FlashMemoryTransferReceiver" 2>/dev/null
    done
    openssl pkcs12 -export -in "$work/$c.pem" -inkey "$work/$c.key" -out "$work/$c.pfx" -passout pass:test \
        -macalg sha1 -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES
done
openssl x509 -in "$work/r.pem" -outform der -out "$work/r.cer"
certmgr -add -c My "$work/r.cer" >/dev/null
certmgr -importKey -c -p test My "$work/r.pfx" >/dev/null
export IMPOSTOR_CERTIFICATE="$work/i.pfx"
export FLASHMEMORY_TRANSFER_TOKEN="$(openssl rand -hex 32)"
# The Sender reads its pin through ConfigurationManager, in the tests from the test assembly's
# config. Mono reads a config once, so the pin is written there before the tests start.
dotnet build tests/FlashMemoryTransfer.Tests
cat > tests/FlashMemoryTransfer.Tests/bin/Debug/net48/FlashMemoryTransfer.Tests.dll.config <<EOF
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <appSettings>
    <add key="ReceiverCertificateFingerprint" value="$(sha256sum < "$work/r.cer" | cut -d' ' -f1)" />
  </appSettings>
</configuration>
EOF
dotnet test tests/FlashMemoryTransfer.Tests --no-build "$@"
