#!/usr/bin/env bash
# Makes the sign-in stand-in's certificate (127.0.0.1 and localhost) once and trusts it on this
# machine: Debian's CA store, then Mono's (cert-sync). Run as root.
set -euo pipefail
dir=/etc/oauth2-standin
if [ ! -f "$dir/standin.pfx" ]; then
  mkdir -p "$dir"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=OAuth2 sign-in stand-in" \
    -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$dir/standin.key" -out "$dir/standin.crt" 2>/dev/null
  openssl pkcs12 -export -inkey "$dir/standin.key" -in "$dir/standin.crt" -out "$dir/standin.pfx" -passout pass:
fi
cp "$dir/standin.crt" /usr/local/share/ca-certificates/oauth2-standin.crt
update-ca-certificates >/dev/null
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
