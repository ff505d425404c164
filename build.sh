#!/bin/bash
# Builds every part and lays out the run folder out/: the host stand-in's folder, with the
# plug-in in Plugins/ and its programs under Plugins/Fenmelix/TriggerCalc as Module1.cAppPath
# expects.
set -e
cd "$(dirname "$0")"
OUT=out
APP=$OUT/Plugins/Fenmelix/TriggerCalc
mkdir -p "$APP/Data"
dotnet build 003_Trigger/src/Trigger.vbproj -nologo -v q -c Release -o build/Trigger
dotnet build 002_EntryTrigger/src/EntryTrigger.vbproj -nologo -v q -c Release -o build/EntryTrigger
dotnet build 001_TriggerCalc/src/TriggerCalc.vbproj -nologo -v q -c Release -o build/TriggerCalc
cp build/TriggerCalc/ActHost.exe "$OUT/"
cp build/TriggerCalc/*.dll "$OUT/Plugins/"
cp build/Trigger/Trigger.exe build/EntryTrigger/EntryTrigger.exe 001_TriggerCalc/src/TriggerCalc.ico "$APP/"
for lib in user32 kernel32; do
  gcc -shared -fPIC -O2 -o "$APP/lib$lib.so" stubs/user32.c
  cp "$APP/lib$lib.so" "$OUT/Plugins/"
done
