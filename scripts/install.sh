#!/usr/bin/env bash
# Installs what the build, the site and the tests need (Debian packages); skips what is there.
set -e
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
command -v nginx >/dev/null || need="$need nginx-light"
command -v curl >/dev/null || need="$need curl"
[ -f /usr/share/javascript/jquery/jquery.min.js ] || need="$need libjs-jquery"
[ -f /usr/share/javascript/bootstrap4/js/bootstrap.min.js ] || need="$need libjs-bootstrap4"
command -v mariadbd >/dev/null || need="$need mariadb-server"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
