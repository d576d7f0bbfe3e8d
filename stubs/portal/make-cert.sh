#!/usr/bin/env bash
# Makes the portal stand-in's certificate for the portal host, if it is missing, and trusts it for
# the current user's Mono (cert-sync --user), so that the programs' own certificate checks pass.
set -e
cd "$(dirname "$0")"
host=www.swisscom-mobile.ch
if [ ! -f portal.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=$host" \
    -addext "subjectAltName=DNS:$host" -keyout portal.key -out portal.pem 2>/dev/null
  openssl pkcs12 -export -legacy -in portal.pem -inkey portal.key -out portal.pfx -passout pass:
fi
cert-sync --user portal.pem >/dev/null
