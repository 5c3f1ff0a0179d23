#!/usr/bin/env bash
# Builds the programs and their tests, then runs every test under a fresh X display, in a HOME and
# a machine registry of their own, whose certificate stores hold the test certificates made here.
# Prints the runner's summary; exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q
dotnet build examples/ComClient/ComClient.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
home=$(mktemp -d)
trap 'rm -rf "$home"' EXIT
export HOME="$home" MONO_REGISTRY_PATH="$home/machine-registry" MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$home/eventlog"
certs="$home/certs"
mkdir -p "$certs/always" "$home/.config/.mono/certs/My"
ln -s My "$home/.config/.mono/certs/MY"
full_length_key() { # an RSA 2048 key whose private parts all have full length: Mono's store drops a shorter one
  while :; do
    openssl genrsa -out "$1" 2048 2>/dev/null
    # In order: version, modulus, public exponent, private exponent (512 hex digits), the five 256-digit parts.
    openssl rsa -in "$1" -traditional -outform DER 2>/dev/null | openssl asn1parse -inform DER |
      awk -F: '/INTEGER/ { n++; if (n >= 4 && length($NF) < (n == 4 ? 512 : 256)) short = 1 } END { exit short }' && return
  done
}
make_certificate() { # name, key usage, issuer (self or ca), days valid (or 2020: valid in 2020 only), extended key usage
  full_length_key "$certs/$1.key"
  openssl req -new -key "$certs/$1.key" -out "$certs/$1.csr" -subj "/CN=$1/emailAddress=$1@example.org"
  printf 'keyUsage=%s\nextendedKeyUsage=%s\nsubjectKeyIdentifier=hash\nauthorityKeyIdentifier=keyid\n' "$2" "${5:-emailProtection}" > "$certs/$1.ext"
  if [ "$4" = 2020 ]; then
    openssl ca -batch -notext -config "$certs/ca.cnf" -startdate 20200101000000Z -enddate 20210101000000Z \
      -extfile "$certs/$1.ext" -in "$certs/$1.csr" -out "$certs/$1.pem" 2>/dev/null
  elif [ "$3" = ca ]; then
    openssl x509 -req -in "$certs/$1.csr" -CA "$certs/ca.pem" -CAkey "$certs/ca.key" -CAcreateserial -days "$4" \
      -extfile "$certs/$1.ext" -out "$certs/$1.pem" 2>/dev/null
  else
    openssl x509 -req -in "$certs/$1.csr" -signkey "$certs/$1.key" -days "$4" -extfile "$certs/$1.ext" -out "$certs/$1.pem" 2>/dev/null
  fi
  openssl x509 -in "$certs/$1.pem" -outform der -out "$certs/$1.cer"
  openssl pkcs12 -export -in "$certs/$1.pem" -inkey "$certs/$1.key" -out "$certs/$1.pfx" -passout pass:test \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
}
# The test CA, trusted as Mono's chain checks want it; it issues alice and the (expired) tsa.
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$certs/ca.key" -out "$certs/ca.pem" -days 3650 -subj "/CN=Test CA" \
  -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
printf '[ca]\ndefault_ca=test\n[test]\ndatabase=%s/index\nnew_certs_dir=%s\nserial=%s/serial\npolicy=any\ndefault_md=sha256\ncertificate=%s/ca.pem\nprivate_key=%s/ca.key\n[any]\ncommonName=supplied\n' \
  "$certs" "$certs" "$certs" "$certs" "$certs" > "$certs/ca.cnf"
touch "$certs/index"; echo 1000 > "$certs/serial"
mkdir -p "$home/.config/.mono/new-certs/Trust"
cp "$certs/ca.pem" "$home/.config/.mono/new-certs/Trust/$(openssl x509 -hash -noout -in "$certs/ca.pem").0"
make_certificate alice digitalSignature,keyEncipherment ca 365             # in My, with its key
make_certificate tsa digitalSignature ca 2020 critical,timeStamping         # in My, with its key, expired
make_certificate frank digitalSignature ca 365                            # in My, without its key
make_certificate bob digitalSignature,keyEncipherment self 365            # in the "always" folder
make_certificate carol digitalSignature self 365                          # in AddressBook, signing only
make_certificate dave keyEncipherment self 1                              # in AddressBook, expires tomorrow
certmgr -add -c -p test My "$certs/alice.pfx" >/dev/null
certmgr -add -c -p test My "$certs/tsa.pfx" >/dev/null
certmgr -add -c My "$certs/frank.cer" >/dev/null
certmgr -add -c AddressBook "$certs/carol.cer" >/dev/null
certmgr -add -c AddressBook "$certs/dave.cer" >/dev/null
cp "$certs/bob.cer" "$certs/always/"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noappdomain "$@"
