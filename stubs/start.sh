#!/bin/bash
# Starts the notificator as a user does, with the stand-ins: LCore, a tray (trayer), the ELROREX
# SpedV stand-in in $HOME/SpedV, a Settings.json that points at 127.0.0.1 when there is none, and the
# stand-in server in the foreground, where the events are typed. DISPLAY must name an X display.
cd "$(dirname "$0")/.." || exit 1
dotnet build stubs/SpedVServer -c Release -v q -nologo && dotnet build src -c Release -v q -nologo || exit 1
mkdir -p "$HOME/SpedV"
cp "stubs/ELROREX SpedV.exe" "$HOME/SpedV/"
[ -f "$HOME/SpedV/Settings.json" ] || echo '{ "server.ip": "127.0.0.1" }' > "$HOME/SpedV/Settings.json"
sh stubs/LCore.sh & lcore=$!
trayer --edge bottom --align right & tray=$!
sleep 1
mono src/bin/Release/net48/ELROREXSpedVNotificator.exe & app=$!
trap 'kill $lcore $tray $app 2>/dev/null' EXIT
mono stubs/SpedVServer/bin/Release/net48/SpedVServer.exe
