#!/usr/bin/env bash
# Set-up for the HTTPS stand-in (HttpsProxy.vb): makes a local CA and one certificate per served host into certs/
# (not tracked; PKCS#12 for .NET) and has Mono trust the CA for the user running this (cert-sync --user).
set -euo pipefail
cd "$(dirname "$0")"
hosts="update.update-portal.example finanzonline.bmf.gv.at"
mkdir -p certs && cd certs
[ -f ca.crt ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=StandIns local CA $RANDOM$RANDOM" -keyout ca.key -out ca.crt 2>/dev/null
for h in $hosts; do
  [ -f "$h.pfx" ] && continue
  openssl req -newkey rsa:2048 -nodes -subj "/CN=$h" -keyout "$h.key" -out "$h.csr" 2>/dev/null
  printf "subjectAltName=DNS:%s\nextendedKeyUsage=serverAuth\n" "$h" > "$h.ext"
  openssl x509 -req -in "$h.csr" -CA ca.crt -CAkey ca.key -CAcreateserial -days 825 -extfile "$h.ext" -out "$h.crt" 2>/dev/null
  openssl pkcs12 -export -passout pass: -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -inkey "$h.key" -in "$h.crt" -out "$h.pfx"
done
# cert-sync makes the user store hold just the list given: the CAs trusted so far (other checkouts) stay in it
{ cat ca.crt; for f in ~/.config/.mono/certs/Trust/*.cer; do [ ! -f "$f" ] || openssl x509 -inform DER -in "$f"; done; } > trust.pem
cert-sync --user trust.pem >/dev/null
