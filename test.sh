#!/bin/bash
# Builds every part and runs all tests: bash test.sh
# As root it first installs the Debian packages the runs need.
set -e
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth libsqlite3-0 openssl xdotool; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  if [ "$(id -u)" = 0 ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $need
  else
    echo "Missing Debian packages:$need (install them, or run this as root)" >&2
    exit 1
  fi
fi
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test Racuni.sln "$@"
