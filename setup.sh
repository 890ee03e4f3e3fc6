#!/usr/bin/env bash
# Installs what the build, the tests and the program need from Debian's packages. Safe to run twice.
set -e
PACKAGES="mono-complete libgdiplus xvfb xauth sqlite3"
missing=""
for p in $PACKAGES; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
  $SUDO apt-get update
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y $missing
fi
