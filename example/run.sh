#!/usr/bin/env bash
# Builds the example and runs it under Mono against the loopback test servers, over FTP and over SFTP.
set -e
cd "$(dirname "$0")/.."
source tests/servers.sh
dotnet build example -v q -nologo
work=$(mktemp -d)
echo "Bestellung $(date)" >"$work/order.txt"
for url in "ftp://127.0.0.1:$FTP_PORT/" "sftp://127.0.0.1:$SSH_PORT$SFTP_DIR/"; do
  echo "== $url"
  mono example/bin/Debug/net48/Example.exe "$url" "$TEST_USER" "$TEST_PASSWORD" "$work/order.txt" "$(mktemp -d)/"
done
