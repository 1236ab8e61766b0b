#!/usr/bin/env bash
# Installs what the machine lacks (Debian's mono-complete and xvfb), builds everything and runs
# the tests on a virtual display.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1024x768x24" dotnet test tests/Tests.vbproj
