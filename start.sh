#!/usr/bin/env bash
# Starts Black Lightning with the stand-ins it needs (see README): the login server and the game
# server stand-ins run in the background, and bin/Stubs.exe is the launcher with its front end,
# which reads what you type here. All settings live in scratch/, so tracked files stay as they are.
set -e
cd "$(dirname "$0")"
dotnet build stubs/Stubs.vbproj -nologo -v q
dotnet build src/SamplePlugin/SamplePlugin.vbproj -nologo -v q
dotnet build src/DevPlugin/DevPlugin.vbproj -nologo -v q
S="$PWD/scratch"
mkdir -p "$S/windows" "$S/config" "$S/desktop"
cp stubs/win.ini "$S/windows/"
[ -d "$S/registry" ] || cp -r stubs/registry "$S/registry"
[ -f "$S/config/SGE.ini" ] || cp stubs/SGE.ini "$S/config/"
# On the first run the computer's options point the Launcher Path at the launcher stand-in.
[ -f bin/BlackLightning.options ] || cat > bin/BlackLightning.options <<XML
<?xml version="1.0" encoding="utf-8"?>
<options name="Black Lightning"><option name="Launcher Path" value="$PWD/bin/Stubs.exe" /></options>
XML
export SystemRoot="$S/windows" MONO_REGISTRY_PATH="$S/registry" XDG_CONFIG_HOME="$S/config"
export XDG_DESKTOP_DIR="$S/desktop" MONO_IOMAP=all BLACKLIGHTNING_LOGIN_SERVER=localhost
# A start while another runs uses that one's servers, and the program hands its arguments on.
if ! pgrep -f "Stubs.exe game-server" >/dev/null; then
  mono bin/Stubs.exe game-server 4901 & GAME=$!
  mono bin/Stubs.exe login-server bin/logins.txt 4901 & LOGIN=$!
  trap 'kill $GAME $LOGIN 2>/dev/null' EXIT
  sleep 1
fi
cd bin && mono BlackLightning.exe "$@"
