#!/bin/sh
# Installs what is missing, builds, starts the test Dovecot and serves the web application on
# 127.0.0.1:8090, runs both test projects, then stops both servers.
set -e
cd "$(dirname "$0")"
scripts/setup.sh
scripts/dovecot.sh
scripts/serve.sh 8090 > /tmp/pop3aspnet-web-8090.log 2>&1 &
SERVE=$!
trap 'kill $SERVE; scripts/dovecot.sh stop' EXIT
for i in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8090/frmSession.aspx && break
  sleep 1
done
POP3ASPNET_URL=http://127.0.0.1:8090/ dotnet test pop3aspnet.slnx --no-build
