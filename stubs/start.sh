#!/bin/sh
# Starts DORDARO the way JALNODOR does, against the update server stand-in on the sample tree in
# stubs/updates: builds, lays out build/run (programs, sample databases, ZIP payloads made from the
# built JALNODOR stand-in and, for the Updatemanager update, from build/DORDARO.exe), points the
# server address setting at 127.0.0.1:8080, starts the server and DORDARO for the sample client
# 12345 in mode 1. The server runs on after DORDARO ends, so that a DORDARO restarted after its own
# update still finds it; Ctrl+C ends it. Needs an X display in DISPLAY.
set -e
cd "$(dirname "$0")/.."
for project in 001_DORDAROStart/src/DORDAROStart.vbproj 002_DORDARO/src/App.vbproj stubs/UpdateServer/UpdateServer.vbproj stubs/JALNODOR/JALNODOR.vbproj; do
  dotnet build -nologo -v q "$project"
done
run=build/run
rm -rf $run && mkdir -p $run/Update && cp -r stubs/updates $run/server
mkdir -p $run/server/download/JALNODOR_BACKUP $run/server/download/JALNODOR_ONLINEHILFE
cp build/DORDARO.exe build/DORDAROStart.exe build/libuser32.dll.so build/Mono.Data.Sqlite.dll $run/
# The installed Updatemanager carries the date of its m_version_date; fct_set_updatelist looks for
# DORDARO.EXE, a hard link so that both names keep the date that DORDAROStart's copy gives. Windows
# finds the folder Update also as UPDATE, the spelling of the Updatemanager's ZIP entry.
touch -d 2023-11-06 $run/DORDARO.exe
ln $run/DORDARO.exe $run/DORDARO.EXE
ln -s Update $run/UPDATE
sed 's|https://update.vendor.example/download/jalnodor/|http://127.0.0.1:8080/|' build/DORDARO.exe.config > $run/DORDARO.exe.config
stubs/sample_db.sh $run
for folder in $run/server/download/*/*/Build_*; do
  category=$(basename $(dirname $(dirname $folder)))
  if [ $category = DORDARO ]; then entry=UPDATE/DORDARO.exe program=build/DORDARO.exe; else entry=JALNODOR.exe program=build/stubs/JALNODOR.exe; fi
  python3 -c "import sys, zipfile; zipfile.ZipFile(sys.argv[1], 'w').write(sys.argv[2], sys.argv[3])" \
    "$folder/$category.zip" $program $entry
done
mono build/stubs/UpdateServer.exe $run/server 8080 &
server=$!
trap 'kill $server' EXIT
trap 'exit 130' INT
sleep 1
cd $run
LD_LIBRARY_PATH=$PWD MONO_IOMAP=all mono DORDARO.exe "12345@$PWD@$PWD/@1@DE@0@-start@Musterkunde GmbH@Anwender@AW" || true
wait $server
