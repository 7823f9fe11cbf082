#!/bin/sh
# Setup of the stand-in servers (Servers.exe): builds it, makes a CA and a server certificate for
# the https hosts (no key is committed: certs/ is ignored), installs the CA for the system and for
# Mono, and writes the catalogue's tracks as MP3 files to audio/.
# Run as root (update-ca-certificates, cert-sync). Start afterwards: see README of the project, or
#   cd stubs/Servers && mono bin/Debug/net48/Servers.exe
set -e
cd "$(dirname "$0")"
HOSTS="www.musicshop.example license.vendor.example subdown.sylaza.cz"

dotnet build Servers.vbproj -nologo -v q >/dev/null

mkdir -p certs
# the CA gets a name of its own, so CAs made by other checkouts can stay trusted beside it
if [ ! -f certs/server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Stand-in servers CA $(date +%s)-$$" \
    -keyout certs/ca.key -out certs/ca.crt 2>/dev/null
  SAN=$(for h in $HOSTS; do printf 'DNS:%s,' "$h"; done | sed 's/,$//')
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.musicshop.example" \
    -keyout certs/server.key -out certs/server.csr 2>/dev/null
  printf 'subjectAltName=%s\nbasicConstraints=CA:FALSE\nextendedKeyUsage=serverAuth\n' "$SAN" > certs/ext.cnf
  openssl x509 -req -in certs/server.csr -CA certs/ca.crt -CAkey certs/ca.key -CAcreateserial \
    -days 3650 -extfile certs/ext.cnf -out certs/server.crt 2>/dev/null
  # Mono reads PKCS#12 made with the older algorithms
  openssl pkcs12 -export -out certs/server.pfx -inkey certs/server.key -in certs/server.crt \
    -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi

cp certs/ca.crt /usr/local/share/ca-certificates/standin-servers-ca-$(openssl x509 -noout -hash -in certs/ca.crt).crt
update-ca-certificates >/dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt || cert-sync /etc/ssl/certs/ca-certificates.crt

mono bin/Debug/net48/Servers.exe --audio audio catalogue.xml
echo "stand-in servers ready"
