#!/usr/bin/env bash
# Installs what building, running and testing need here (Debian packages, idempotent) and builds
# the roaster stand-in's pty helper into run/.
set -e
cd "$(dirname "$0")"
packages="mono-devel xvfb xauth socat nginx-light gcc python3"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
mkdir -p run
gcc -shared -fPIC -o run/ptyioctl.so stubs/roaster/ptyioctl.c -ldl
