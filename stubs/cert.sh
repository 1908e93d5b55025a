#!/bin/sh
# Makes the token endpoint stand-in's self-signed localhost certificate (stubs/cert.pfx) and has Mono trust it.
cd "$(dirname "$0")" && [ -f cert.pfx ] && exit 0
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -keyout key.pem -out cert.pem -subj "/CN=localhost/OU=$(date +%s)" -addext subjectAltName=DNS:localhost &&
openssl pkcs12 -export -legacy -in cert.pem -inkey key.pem -out cert.pfx -passout pass: && cert-sync --user cert.pem
