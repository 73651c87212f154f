#!/usr/bin/env bash
# Builds the program and the stand-ins, starts the stand-ins (stubs/) with the database kept in
# RUN/xCarrier.db, and runs the program in RUN (default ./run), which holds its INBOX folder.
# Without a display it starts a virtual one (Xvfb) with a system tray (trayer).
set -euo pipefail
cd "$(dirname "$0")"
run=$(realpath -m "${1:-run}")
dotnet build src/BatchShipmentThread.vbproj
dotnet build stubs/Stubs.vbproj
inbox='c:\Shipping\ECS\SupplierBatchShipRequest\INBOX'
mkdir -p "$run/$inbox" "$run/c:/Shipping/ECS/SupplierBatchShipRequest"
# XmlDocument.Load turns the backslashes of the INBOX path into slashes: that path leads to INBOX too.
ln -sfn "../../../../$inbox" "$run/c:/Shipping/ECS/SupplierBatchShipRequest/INBOX"
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
mono stubs/bin/Debug/net48/Stubs.exe "$run/xCarrier.db" &
pids+=($!)
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :43 -screen 0 1024x768x24 -nolisten tcp &
  pids+=($!)
  export DISPLAY=:43
  sleep 1
  trayer --edge top --align left --widthtype request --heighttype pixel --height 24 &
  pids+=($!)
fi
for i in $(seq 100); do (exec 3<>/dev/tcp/localhost/1433) 2>/dev/null && break; sleep 0.2; done
cd "$run"
mono "$OLDPWD/src/bin/Debug/net48/BatchShipmentThread.exe"
