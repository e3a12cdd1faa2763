#!/usr/bin/env bash
# Installs what is missing, starts the loopback test servers, builds and runs the tests under Mono.
set -e
cd "$(dirname "$0")/.."
source tests/servers.sh
dotnet test tests
