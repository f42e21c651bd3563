#!/usr/bin/env bash
# Runs the tests (run.sh test) or the example (run.sh example FILE FOLDER) against Azurite, the
# local stand-in for Azure Blob Storage: installs what is missing, starts Azurite's blob service on
# 127.0.0.1:10000, runs, stops that Azurite again and exits with the run's status.
here=$(cd "$(dirname "$0")" && pwd)
sudo=; [ "$(id -u)" = 0 ] || sudo=sudo
if ! command -v mono >/dev/null; then
  $sudo apt-get update && DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y mono-devel || exit 1
fi
[ -d "$here/stubs/node_modules" ] || (cd "$here/stubs" && npm ci) || exit 1
"$here/stubs/node_modules/.bin/azurite-blob" --blobHost 127.0.0.1 --blobPort 10000 \
  --disableTelemetry --inMemoryPersistence --silent &
azurite=$!
for i in $(seq 60); do
  (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null && break
  sleep 1
done
case "${1:-test}" in
  test) dotnet test "$here/tests" ;;
  example) dotnet build "$here/example" -v q -nologo -clp:ErrorsOnly &&
    mono "$here/example/bin/Debug/net48/KHAzureFunctionsExample.exe" "$2" "$3" ;;
  *) echo "usage: run.sh test | run.sh example FILE FOLDER"; false ;;
esac
status=$?
kill "$azurite"; wait "$azurite"
exit $status
