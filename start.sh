#!/bin/sh
# Builds the web application and serves it at http://127.0.0.1:8080/frmSession.aspx until Ctrl-C.
set -e
cd "$(dirname "$0")"
scripts/setup.sh
exec scripts/serve.sh 8080
