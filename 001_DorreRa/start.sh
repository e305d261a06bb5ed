#!/usr/bin/env bash
# Starts the scheduler service in the foreground under mono-service (usage: start.sh [FOLDER],
# default ./run), in a run folder laid out by layout.sh, with LinkOPC running beside it until the
# service stops. mono-service writes its process id to FOLDER/DorreRa.lock.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
run=${1:-run}
bash "$top/001_DorreRa/layout.sh" "$run"
cd "$run"
./LinkOPC infinity &
trap 'kill $! && wait $! || true' EXIT
MONO_IOMAP=all mono-service --debug -d:"$PWD" -l:"$PWD/DorreRa.lock" "$top/001_DorreRa/src/bin/Debug/net48/DorreRa.exe"
