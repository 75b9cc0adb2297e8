#!/bin/sh
# Runs the example under xsp4 at http://127.0.0.1:PORT/osa/ (PORT defaults to 8090): copies the built
# Torvalix.dll and log4net.dll (from BUILD, default 006_Torvalix/src/bin/Debug) into example/bin and
# starts xsp4 (stubs/Xsp4: Debian's xsp4 made to load on Mono 6.8) until it is sent SIGTERM or SIGINT.
#   run.sh [PORT [BUILD]]
set -e
example=$(cd "$(dirname "$0")" && pwd)
port=${1:-8090}
build=${2:-$example/../src/bin/Debug}
xsp=$example/../../stubs/Xsp4/bin
sh "$example/../../stubs/Xsp4/make.sh" "$xsp"
mkdir -p "$example/bin" "$example/App_Data"
cp "$build/Torvalix.dll" "$build/log4net.dll" "$example/bin/"
cd "$example"
MONO_PATH="$xsp" exec mono "$xsp/xsp4.exe" --address 127.0.0.1 --port "$port" --root "$example" --applications "/osa:$example" --nonstop
