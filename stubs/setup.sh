#!/usr/bin/env bash
# Setup for the stand-ins: the TLS certificate for *.gst.gov.in (a PFX for the stand-in server,
# trusted in the user's NSS database for Chromium), the registry values of Chrome's and Edge's
# BLBeacon version (Mono's registry files, the version Chromium prints), and, when a folder is
# given, the two DEBUG_MODE URL files in it for the stand-in server's port.
# Usage: stubs/setup.sh [FOLDER [PORT]]
set -euo pipefail
folder=${1:-}
port=${2:-18080}

certdir="$HOME/.gst-standin"
mkdir -p "$certdir"
if [ ! -f "$certdir/portal.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=*.gst.gov.in" \
    -addext "subjectAltName=DNS:*.gst.gov.in,DNS:gst.gov.in" \
    -keyout "$certdir/key.pem" -out "$certdir/cert.pem" 2>/dev/null
  openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey "$certdir/key.pem" -in "$certdir/cert.pem" -out "$certdir/portal.pfx"
fi
mkdir -p "$HOME/.pki/nssdb"
[ -f "$HOME/.pki/nssdb/cert9.db" ] || certutil -d "sql:$HOME/.pki/nssdb" -N --empty-password
certutil -d "sql:$HOME/.pki/nssdb" -D -n gst-standin 2>/dev/null || true
certutil -d "sql:$HOME/.pki/nssdb" -A -t "C,," -n gst-standin -i "$certdir/cert.pem"

version=$(chromium --version 2>/dev/null | awk '{print $2}')
for key in google/chrome microsoft/edge; do
  mkdir -p "$HOME/.mono/registry/CurrentUser/software/$key/blbeacon"
  printf '<values><value name="version" type="string">%s</value></values>' "$version" \
    > "$HOME/.mono/registry/CurrentUser/software/$key/blbeacon/values.xml"
done

if [ -n "$folder" ]; then
  # Mono maps C:\SecurityFiles\GWS\... to C:/SecurityFiles/GWS/... when it reads, but its
  # File.Exists looks for the name as written: both are laid down.
  mkdir -p "$folder/C:/SecurityFiles/GWS"
  for name in GWS BWS; do
    url="http://127.0.0.1:$port/${name}Services.ashx?"
    printf '%s' "$url" > "$folder/C:/SecurityFiles/GWS/${name}URL.txt"
    printf '%s' "$url" > "$folder/C:\\SecurityFiles\\GWS\\${name}URL.txt"
  done
fi
echo "setup: certificate, registry ($version) ${folder:+and URL files in $folder }done"
