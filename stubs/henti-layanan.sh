#!/bin/bash
# Stops the online-services stand-in started by mulai-layanan.sh and removes its /etc/hosts line and
# its trusted CA.
cd "$(dirname "$0")"
[ -f layanan.pid ] && kill "$(cat layanan.pid)" 2>/dev/null; rm -f layanan.pid
sed -i '/# layanan-stub SYRENIX/d' /etc/hosts
rm -f /usr/local/share/ca-certificates/layanan-stub.crt
update-ca-certificates --fresh >/dev/null 2>&1
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1 || true
