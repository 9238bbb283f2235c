#!/usr/bin/env bash
# Stands in for the certificates SAT and the PAC issue: makes test certificates with openssl.
# Usage: bash stubs/setup.sh [folder]   (default: stubs/certs beside this script). Files that
# already exist are kept, so running it again changes nothing.
#   csd.cer (DER), csd.pfx, csd.pem, csd.key  issuer CSD, RFC XYZ010101AB1, NoCertificado 30001000000500003416
#   pac.pfx                                   the PAC's key and certificate for SelloSAT
#   smtp.pfx                                  TLS certificate of the local SMTP stand-in (localhost)
# Every .pfx is written with -legacy (Mono cannot read OpenSSL 3's default) and password 12345678a.
set -euo pipefail
DIR="${1:-$(cd "$(dirname "$0")" && pwd)/certs}"
PASS=12345678a
mkdir -p "$DIR"
cd "$DIR"

# serial_hex NUMBER: the certificate serial whose bytes are the ASCII digits of NUMBER, as SAT does.
serial_hex() { printf '0x'; printf '%s' "$1" | od -An -tx1 | tr -d ' \n'; }

# make NAME SUBJECT SERIAL [EXTENSION...]: a self-signed RSA 2048 / SHA256 certificate.
make() {
  local name=$1 subj=$2 serial=$3; shift 3
  [ -f "$name.pfx" ] && return 0
  local ext=()
  for e in "$@"; do ext+=(-addext "$e"); done
  openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -subj "$subj" \
    -set_serial "$serial" "${ext[@]}" -keyout "$name.key" -out "$name.pem" 2>/dev/null
  openssl pkcs12 -export -legacy -inkey "$name.key" -in "$name.pem" -out "$name.pfx" -passout pass:$PASS
}

make csd "/CN=EMPRESA DE PRUEBA SA DE CV/O=EMPRESA DE PRUEBA SA DE CV/x500UniqueIdentifier=XYZ010101AB1/serialNumber=XAXX010101HDFXXX01/OU=Matriz" \
  "$(serial_hex 30001000000500003416)" "keyUsage=critical,digitalSignature,nonRepudiation"
[ -f csd.cer ] || openssl x509 -in csd.pem -outform DER -out csd.cer
make pac "/CN=PAC DE PRUEBA/O=PAC DE PRUEBA SA DE CV/x500UniqueIdentifier=PAC010101AAA" \
  "$(serial_hex 30001000000500003456)"
make smtp "/CN=localhost" "$(date +%s)" "subjectAltName=DNS:localhost,IP:127.0.0.1"
rm -f pac.key pac.pem smtp.key smtp.pem
echo "certificates in $DIR"
