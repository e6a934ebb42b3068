#!/bin/sh
# Starts DORDARO the way JALNODOR does, against the update server stand-in on the sample tree in
# stubs/updates: builds, lays out build/run (programs, sample databases, ZIP payloads made from the
# built JALNODOR stand-in), points the server address setting at 127.0.0.1:8080, starts the server
# and DORDARO for the sample client 12345 in mode 1. Needs an X display in DISPLAY.
set -e
cd "$(dirname "$0")/.."
for project in 001_DORDAROStart/src/DORDAROStart.vbproj 002_DORDARO/src/App.vbproj stubs/UpdateServer/UpdateServer.vbproj stubs/JALNODOR/JALNODOR.vbproj; do
  dotnet build -nologo -v q "$project"
done
run=build/run
rm -rf $run && mkdir -p $run && cp -r stubs/updates $run/server
cp build/DORDARO.exe build/DORDAROStart.exe build/libuser32.dll.so build/Mono.Data.Sqlite.dll $run/
sed 's|https://update.vendor.example/download/jalnodor/|http://127.0.0.1:8080/|' build/DORDARO.exe.config > $run/DORDARO.exe.config
stubs/sample_db.sh $run
for folder in $run/server/download/*/*/Build_*; do
  python3 -c "import sys, zipfile; zipfile.ZipFile(sys.argv[1], 'w').write(sys.argv[2], 'JALNODOR.exe')" \
    "$folder/$(basename $(dirname $(dirname $folder))).zip" build/stubs/JALNODOR.exe
done
mono build/stubs/UpdateServer.exe $run/server 8080 &
trap 'kill $!' EXIT
sleep 1
cd $run
PATH="$OLDPWD/stubs/browser:$PATH" MONO_IOMAP=all mono DORDARO.exe "12345@$PWD@$PWD/@1@DE@0@-start@Musterkunde GmbH@Anwender@AW"
