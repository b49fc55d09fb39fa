#!/usr/bin/env bash
# Makes this machine ready for the tests and the example, and can run again:
# - installs what is missing (Mono, libgdiplus, CUPS with CUPS-PDF, openssl, a font);
# - makes a local CA and a certificate for secure.shippingapis.com, and has Mono trust the CA;
# - builds the USPS Web Tools stand-in (stubs/UspsWebToolsStandIn) and starts it in the
#   background as a proxy on 127.0.0.1, port $1 or 8931;
# - starts cupsd with the CUPS-PDF printer "PDF", which writes each job to ~/PDF.
set -euo pipefail
port=${1:-8931}
standin=$(cd "$(dirname "$0")" && pwd)/UspsWebToolsStandIn
cert=$standin/cert
sudo=""; [ "$(id -u)" = 0 ] || sudo=sudo

missing=""
for package in mono-devel libgdiplus ca-certificates-mono openssl fonts-dejavu-core cups printer-driver-cups-pdf; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  $sudo apt-get update
  $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $missing
fi

if [ ! -f "$cert/server.pfx" ]; then
  mkdir -p "$cert"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=USPS Web Tools stand-in CA $(date +%s%N)" \
    -addext basicConstraints=critical,CA:TRUE -addext keyUsage=keyCertSign,cRLSign \
    -keyout "$cert/ca.key" -out "$cert/ca.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=secure.shippingapis.com" \
    -keyout "$cert/server.key" -out "$cert/server.csr" 2>/dev/null
  printf 'subjectAltName=DNS:secure.shippingapis.com\nextendedKeyUsage=serverAuth\n' >"$cert/server.ext"
  openssl x509 -req -days 3650 -in "$cert/server.csr" -CA "$cert/ca.crt" -CAkey "$cert/ca.key" \
    -CAcreateserial -extfile "$cert/server.ext" -out "$cert/server.crt" 2>/dev/null
  # Mono reads PKCS#12 files sealed with 3DES and SHA-1, not OpenSSL 3's default.
  openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
    -inkey "$cert/server.key" -in "$cert/server.crt" -out "$cert/server.pfx"
fi
trusted=/usr/local/share/ca-certificates/usps-web-tools-stand-in.crt
if ! cmp -s "$cert/ca.crt" "$trusted"; then
  $sudo cp "$cert/ca.crt" "$trusted"
  $sudo update-ca-certificates >/dev/null
fi

dotnet build "$standin/UspsWebToolsStandIn.vbproj" -c Release -nologo -v q
pkill -f UspsWebToolsStandIn.exe || true
nohup mono "$standin/bin/Release/net48/UspsWebToolsStandIn.exe" "$port" "$cert/server.pfx" \
  >"$standin/bin/stand-in.log" 2>&1 &
for _ in $(seq 100); do
  (echo >"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
  sleep 0.2
done

pgrep -x cupsd >/dev/null || $sudo cupsd
for _ in $(seq 100); do
  lpstat -r 2>/dev/null | grep -q 'is running' && break
  sleep 0.2
done
lpstat -p PDF >/dev/null 2>&1 ||
  $sudo lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
echo "USPS Web Tools stand-in on 127.0.0.1:$port; printer PDF ready"
