#!/bin/bash
# Builds every part and lays out the run folder out/: the host stand-in's folder, with the
# plug-in in Plugins/ and its programs under Plugins/Fenmelix/TriggerCalc as Module1.cAppPath
# expects.
set -e
cd "$(dirname "$0")"
OUT=out${BUILD_TAG:+-$BUILD_TAG}
BIN=build/bin/$BUILD_TAG
APP=$OUT/Plugins/Fenmelix/TriggerCalc
mkdir -p "$APP/Data"
dotnet build 003_Trigger/src/Trigger.vbproj -nologo -v q -c Release
dotnet build 002_EntryTrigger/src/EntryTrigger.vbproj -nologo -v q -c Release
dotnet build 001_TriggerCalc/src/TriggerCalc.vbproj -nologo -v q -c Release
cp $BIN/TriggerCalc/ActHost.exe "$OUT/"
cp $BIN/TriggerCalc/*.dll "$OUT/Plugins/"
cp $BIN/Trigger/Trigger.exe $BIN/EntryTrigger/EntryTrigger.exe 001_TriggerCalc/src/TriggerCalc.ico "$APP/"
gcc -shared -fPIC -O2 -o "$APP/libuser32.so" stubs/user32.c
cp "$APP/libuser32.so" "$APP/libkernel32.so"
cp "$APP"/lib*.so "$OUT/Plugins/"
cp -n stubs/Sample.pad "$OUT/Sample.pad"
# Sample calculation and trigger (the Recalc button of the sample's contact layout runs them),
# for the sample database at its place in the run folder.
for f in stubs/SampleData/*; do
  [ -e "$APP/Data/${f##*/}" ] || sed "s#@DB@#$(realpath "$OUT")/Sample.pad#" "$f" > "$APP/Data/${f##*/}"
done
cp -n "$APP/Trigger.exe" "$APP/Data/CONT_Totals.exe"
