#!/bin/bash
# Makes, once, the keys and certificates of the AT web-service stand-in (stubs/certs/): its RSA key
# for the credentials, with ChaveCifraPublicaAT2027.cer its public half; its server certificate
# for localhost, which Mono is made to trust; and EnvioGT's client certificates, in the .pfx files
# the code names, with the passwords it names (legacy encryption, which Mono reads).
# With a folder as argument, copies the three files that EnvioGT expects beside its exe there.
set -e
destino=${1:+$(realpath "$1")}
cd "$(dirname "$0")"
mkdir -p certs
cd certs
novo() { openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=$2" $3 -keyout "$1.key" -out "$1.crt" 2>/dev/null; }
if [ ! -f prod.crt ]; then
  novo at "AT stand-in"
  openssl x509 -in at.crt -outform der -out ChaveCifraPublicaAT2027.cer
  # A subject of its own: Mono's store files a certificate under its subject's hash.
  novo localhost "localhost/O=EnvioGT stand-in $(date +%s%N)" "-addext subjectAltName=DNS:localhost"
  novo test "999999990 test"
  openssl pkcs12 -export -legacy -in test.crt -inkey test.key -out TesteWebServices.pfx -passout "pass:<TEST_CERTIFICATE_PASSWORD>"
  novo prod "999999990"
  openssl pkcs12 -export -legacy -in prod.crt -inkey prod.key -out 999999990_2025.pfx -passout "pass:<CERTIFICATE_PASSWORD>"
fi
cert-sync --user localhost.crt > /dev/null
if [ -n "$destino" ]; then cp ChaveCifraPublicaAT2027.cer TesteWebServices.pfx 999999990_2025.pfx "$destino"; fi
