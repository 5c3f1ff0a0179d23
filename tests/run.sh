#!/usr/bin/env bash
# Builds the programs and their tests, then runs every test under a fresh X display, in a HOME and
# a machine registry of their own, whose certificate stores hold the test certificates made here.
# Prints the runner's summary; exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
home=$(mktemp -d)
export HOME="$home" MONO_REGISTRY_PATH="$home/machine-registry" MONO_IOMAP=all
certs="$home/certs"
mkdir -p "$certs/always" "$home/.config/.mono/certs/My"
ln -s My "$home/.config/.mono/certs/MY"
make_certificate() { # name, key usage, days valid
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$certs/$1.key" -out "$certs/$1.pem" -days "$3" \
    -subj "/CN=$1/emailAddress=$1@example.org" -addext "keyUsage=$2" -addext "extendedKeyUsage=emailProtection" 2>/dev/null
  openssl x509 -in "$certs/$1.pem" -outform der -out "$certs/$1.cer"
  openssl pkcs12 -export -in "$certs/$1.pem" -inkey "$certs/$1.key" -out "$certs/$1.pfx" -passout pass:test \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
}
make_certificate alice digitalSignature,keyEncipherment 365  # in My, with its key
make_certificate bob digitalSignature,keyEncipherment 365    # in the "always" folder
make_certificate carol digitalSignature 365                  # in AddressBook, signing only
make_certificate dave keyEncipherment 1                      # in AddressBook, expires tomorrow
certmgr -add -c -p test My "$certs/alice.pfx" >/dev/null
certmgr -add -c AddressBook "$certs/carol.cer" >/dev/null
certmgr -add -c AddressBook "$certs/dave.cer" >/dev/null
cp "$certs/bob.cer" "$certs/always/"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noappdomain "$@"
