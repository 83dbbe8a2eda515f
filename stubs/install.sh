#!/usr/bin/env bash
# Installs the Debian packages that the program and its stand-ins need, where they are missing.
set -euo pipefail
need=""
for p in mono-complete xvfb xdotool; do dpkg -s $p >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
