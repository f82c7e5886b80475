#!/bin/bash
# Starts the radio stand-in: a pty pair made by socat (/tmp/ttyRADIO for the program,
# /tmp/ttyRADIO-stub for the radio), the preload library that lets Mono's SerialPort set DTR/RTS on
# a pty, and the Kenwood radio itself in the foreground: type a frequency in Hz or a mode digit to
# turn its dial. Start the program in another terminal with the LD_PRELOAD line this prints.
set -e
cd "$(dirname "$0")"
command -v socat >/dev/null && command -v gcc >/dev/null || {
    apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq socat gcc libc6-dev >/dev/null; }
gcc -shared -fPIC -O2 -o RadioStub/ptymodem.so RadioStub/ptymodem.c -ldl
dotnet build RadioStub -nologo -v q >/dev/null
[ -f radio.pid ] && kill "$(cat radio.pid)" 2>/dev/null || true
socat pty,raw,echo=0,link=/tmp/ttyRADIO pty,raw,echo=0,link=/tmp/ttyRADIO-stub &
SOCAT=$!
echo $SOCAT > radio.pid
trap 'kill $SOCAT 2>/dev/null; [ "$(cat radio.pid 2>/dev/null)" = "$SOCAT" ] && rm -f radio.pid' EXIT
sleep 1
echo "Program: LD_PRELOAD=$PWD/RadioStub/ptymodem.so MONO_IOMAP=all mono src/bin/Debug/net48/WindowsApplication1.exe"
echo "Di ⚙: protokol Kenwood, port /tmp/ttyRADIO, 9600 baud."
mono RadioStub/bin/Debug/net48/RadioStub.exe /tmp/ttyRADIO-stub
