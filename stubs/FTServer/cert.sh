#!/usr/bin/env bash
# Makes the self-signed certificate for updates.example and payments.example that the stand-in server serves over TLS
# (~/.ftserver/server.pfx), and has Mono trust it.
set -e
dir="$HOME/.ftserver"
if [ ! -f "$dir/server.pfx" ]; then
  mkdir -p "$dir"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=updates.example \
    -addext subjectAltName=DNS:updates.example,DNS:payments.example -keyout "$dir/server.key" -out "$dir/server.pem" 2>/dev/null
  openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
    -inkey "$dir/server.key" -in "$dir/server.pem" -out "$dir/server.pfx"
fi
cert-sync --user "$dir/server.pem" > /dev/null
