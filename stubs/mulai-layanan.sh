#!/bin/bash
# Starts the stand-in for the online services (QRZ.com, HamQTH, callook.info and the callsign and
# callbook addresses on app.qsolog.example) on this machine. Run as root. It makes a CA and a server
# certificate for those names if none exists (kept out of git), trusts the CA, points the names at
# this machine with one /etc/hosts line, then builds and starts LayananStub. Stop: henti-layanan.sh.
set -e
cd "$(dirname "$0")"
NAMA="xmldata.qrz.com www.hamqth.com callook.info app.qsolog.example"
TANDA="# layanan-stub SYRENIX"
for p in openssl update-ca-certificates cert-sync; do
    command -v $p >/dev/null || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq openssl ca-certificates ca-certificates-mono >/dev/null; break; }
done
if [ ! -f server.pfx ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Layanan Stub CA" \
        -keyout ca.key -out ca.crt 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=xmldata.qrz.com" -keyout server.key -out server.csr 2>/dev/null
    printf "subjectAltName=%s\nextendedKeyUsage=serverAuth\n" "$(for n in $NAMA; do printf "DNS:%s," $n; done | sed 's/,$//')" > server.ext
    openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 \
        -extfile server.ext -out server.crt 2>/dev/null
    openssl pkcs12 -export -inkey server.key -in server.crt -passout pass: \
        -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out server.pfx
    rm -f server.csr server.ext
fi
cp ca.crt /usr/local/share/ca-certificates/layanan-stub.crt
update-ca-certificates >/dev/null 2>&1
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1 || true
grep -q "$TANDA" /etc/hosts || echo "127.0.0.1 $NAMA $TANDA" >> /etc/hosts
dotnet build LayananStub -nologo -v q >/dev/null
nohup mono LayananStub/bin/Debug/net48/LayananStub.exe server.pfx data > layanan.log 2>&1 &
echo $! > layanan.pid
sleep 1
cat layanan.log
