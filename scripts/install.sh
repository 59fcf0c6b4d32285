#!/usr/bin/env bash
# Installs the Debian packages the site and its tests need (as root).
set -euo pipefail
packages="mono-complete mono-fastcgi-server4 nginx wkhtmltopdf postgresql-15 poppler-utils"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi
