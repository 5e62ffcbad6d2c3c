#!/bin/bash
# Stand-in for the OS's HTTPS port binding (on Windows an installer binds a certificate to the
# port). Mono's HttpListener reads the certificate of port N from
# ~/.config/.mono/httplistener/N.cer and its key from N.pvk; HttpClient (the program's
# self-check) trusts it once cert-sync has put it in the user's store. Makes a self-signed
# certificate for localhost when the port has none.
set -e
port=${1:-18443}
dir=~/.config/.mono/httplistener
[ -f "$dir/$port.cer" ] && [ -f "$dir/$port.pvk" ] && exit 0
mkdir -p "$dir"
tmp=$(mktemp -d)
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
    -addext subjectAltName=DNS:localhost -keyout "$tmp/key.pem" -out "$tmp/cert.pem" 2>/dev/null
openssl x509 -in "$tmp/cert.pem" -outform DER -out "$dir/$port.cer"
openssl rsa -in "$tmp/key.pem" -outform PVK -pvk-none -out "$dir/$port.pvk" 2>/dev/null
cert-sync --quiet --user "$tmp/cert.pem"
rm -rf "$tmp"
