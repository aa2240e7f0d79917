#!/usr/bin/env bash
# Makes the self-signed certificate for payments.example that the stand-in server serves over TLS
# (~/.ftserver/payments.pfx), and has Mono trust it.
set -e
dir="$HOME/.ftserver"
if [ ! -f "$dir/payments.pfx" ]; then
  mkdir -p "$dir"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=payments.example \
    -addext subjectAltName=DNS:payments.example -keyout "$dir/payments.key" -out "$dir/payments.pem" 2>/dev/null
  openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
    -inkey "$dir/payments.key" -in "$dir/payments.pem" -out "$dir/payments.pfx"
fi
cert-sync --user "$dir/payments.pem" > /dev/null
