#!/usr/bin/env bash
# Starts SP30 as a user runs it (on $DISPLAY), with the stand-ins of stubs/ (README.md): the GPS device
# GPSTSP30, firmware 0102, behind the serial line /dev/ttyUSB0 (pick that port), the serial cable
# (LD_PRELOAD) and the update server on 127.0.0.1:8030, reached through http_proxy. The firmware that
# an update sends is written to stubs/GPSTSP30.img. Run it as root (it makes the /dev link).
cd "$(dirname "$0")"
socat PTY,link=/dev/ttyUSB0,raw,echo=0 EXEC:"mono stubs/bin/Debug/net48/GpsDevice.exe GPSTSP30 0102 stubs/GPSTSP30.img" &
nginx -p stubs/ -c nginx.conf &
trap 'kill $(jobs -p)' EXIT
sleep 1
http_proxy=http://127.0.0.1:8030 LD_PRELOAD=$PWD/stubs/serialcable.so mono src/bin/Debug/net48/SP30.exe
