#!/bin/sh
# Installs what a new Debian machine lacks (Mono, Dovecot, nginx, the Mono FastCGI server),
# then builds the solution; NuGet packages come with the build's restore.
set -e
cd "$(dirname "$0")/.."
missing=""
for pair in curl:curl mono:mono-devel dovecot:dovecot-pop3d nginx:nginx-light fastcgi-mono-server4:mono-fastcgi-server4; do
  command -v ${pair%%:*} >/dev/null || missing="$missing ${pair#*:}"
done
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
dotnet build pop3aspnet.slnx
