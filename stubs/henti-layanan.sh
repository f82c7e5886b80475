#!/bin/bash
# Stops the online-services stand-in started by mulai-layanan.sh and removes its /etc/hosts line.
cd "$(dirname "$0")"
[ -f layanan.pid ] && kill "$(cat layanan.pid)" 2>/dev/null; rm -f layanan.pid
sed -i '/# layanan-stub SYRENIX/d' /etc/hosts
