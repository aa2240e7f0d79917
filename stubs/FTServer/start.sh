#!/usr/bin/env bash
# Starts the update server stand-in on 127.0.0.1 with a content folder (default: sample/) and a port (default 8888),
# and prints the http_proxy value that points the programs at it.
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/cert.sh"
exec mono "$here/bin/Debug/net48/FTServer.exe" "${1:-$here/sample}" "${2:-8888}"
