#!/usr/bin/env bash
# Test setup for the tests that reach a stand-in over TLS: a test authority, made once for this user
# and added to Mono's trust store, a server certificate for the service hosts of SVC, JMR and JMT,
# and SVC's client certificate file IbanityP.jam, opened with the given password.
#   make-test-certs.sh <folder> <password>
set -eu
authority="$HOME/.cache/backend-test-authority"
if [ ! -f "$authority/ca.pem" ]; then
  mkdir -p "$authority"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Back end test authority" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout "$authority/ca.key" -out "$authority/ca.pem" 2>/dev/null
  cert-sync --quiet --user "$authority/ca.pem"
fi
cd "$1"
cp "$authority/ca.pem" "$authority/ca.key" .
sign() { # name, extensions
  openssl req -new -newkey rsa:2048 -nodes -subj "/CN=$1" -keyout "$1.key" -out "$1.csr" 2>/dev/null
  printf '%s\n' "$2" > "$1.ext"
  openssl x509 -req -in "$1.csr" -CA ca.pem -CAkey ca.key -CAcreateserial -days 2 -extfile "$1.ext" -out "$1.pem" 2>/dev/null
}
sign server "subjectAltName=DNS:api.ibanity.com,DNS:api.codabox.com,DNS:sandbox-api.codabox.com,DNS:service.example,DNS:svc.logservice.example,DNS:updates.example
extendedKeyUsage=serverAuth"
sign client "extendedKeyUsage=clientAuth"
openssl pkcs12 -export -in client.pem -inkey client.key -out IbanityP.jam -passout "pass:$2" \
  -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
cert-sync --quiet --user ca.pem
