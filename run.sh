#!/usr/bin/env bash
# Runs the parts on this machine under Mono (see README.md):
#   ./run.sh service          builds, lays out the home folder under .run/, sets the registry values
#                             (installing the service), starts the peer replacement on 127.0.0.1:8765
#                             and the service
#   ./run.sh stop             stops the service and the peer replacement
#   ./run.sh console          starts the peer replacement and the console (under Xvfb on :99 when
#                             there is no DISPLAY), with the browser stand-in first on PATH
#   ./run.sh utils [-i|-u]    runs CTMPUtils in .run/
#   ./run.sh example WEB FILE runs RalneNo's example
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
RUN=$PWD/.run HOME_DIR=$PWD/.run/home HOST=$PWD/.run/host PEER=$PWD/.run/peer
OUT=bin/Debug/net48 REG=/etc/mono/registry/LocalMachine/software
SERVICE=$HOME_DIR/bin/CTMsgWorker.exe SERVICEREG="/etc/mono/registry/LocalMachine/system/currentcontrolset/services/ct messaging peer for php"

layout() {
  dotnet build BackEnd.sln -nologo -v q >/dev/null
  mkdir -p "$HOME_DIR/bin" "$HOME_DIR/BaseRemoteFiles" "$HOST/Inst1/Routines" "$HOST/Development/Bin" \
    "$PEER" "$REG/obvezo/msgpeerforphp" "$REG/routinehoststandin" "$SERVICEREG"
  # A new file for each, so that a running service keeps the files it has open.
  cp --remove-destination CTMsgWorker/src/$OUT/*.exe CTMsgWorker/src/$OUT/*.dll RalneNo/src/$OUT/RalneNo.dll "$HOME_DIR/bin/"
  cp -n CTMsgWorker/src/MsgPeerService.Config "$HOME_DIR/bin/"
  cp CTMsgWorkerConsole/src/SetServiceIdentity.vbs "$HOME_DIR/bin/"
  cp -n CTMsgWorkerConsole/src/BaseRemoteFiles/CTMPConfig.php "$HOME_DIR/BaseRemoteFiles/"
  echo "<values><value name=\"CTMPPHP_HOME\" type=\"string\">$HOME_DIR</value></values>" \
    > "$REG/obvezo/msgpeerforphp/values.xml"
  echo "<values><value name=\"Home\" type=\"string\">$HOST</value>" \
    "<value name=\"ActorsGroup\" type=\"string\">CTSIPC_Actors</value>" \
    "<value name=\"CliUsersGroup\" type=\"string\">CTSIPC_CliUsers</value>" \
    "<value name=\"AdminsGroup\" type=\"string\">CTSIPC_Admins</value></values>" \
    > "$REG/routinehoststandin/values.xml"
  echo "<values><value name=\"ImagePath\" type=\"string\">$SERVICE</value></values>" > "$SERVICEREG/values.xml"
}

# Starts the peer replacement unless it runs already. It starts out configured with the credentials
# of the shipped MsgPeerService.Config, as the console's Configure Remote Directory would leave it.
peer() {
  kill -0 "$(cat "$RUN/peer.pid" 2>/dev/null)" 2>/dev/null && return
  [ -f "$PEER/CTMPConfig.php" ] || printf 'uploaddir = uploads\nusername = obvezo\npassword = YOUR_PASSWORD\n' > "$PEER/CTMPConfig.php"
  nohup mono stubs/PeerSite/$OUT/PeerSite.exe 8765 "$PEER" > "$RUN/peer.log" 2>&1 &
  echo $! > "$RUN/peer.pid"
}

case "$1" in
  service)
    layout
    peer
    mono-service -l:"$SERVICE.lock" -d:"$HOME_DIR/bin" "$SERVICE"
    echo "Service started; home $HOME_DIR, peer files in $PEER, requests go into $PEER/requests" ;;
  stop)
    kill "$(cat "$SERVICE.lock" 2>/dev/null)" 2>/dev/null || true
    kill "$(cat "$RUN/peer.pid" 2>/dev/null)" 2>/dev/null || true ;;
  console)
    layout
    peer
    if [ -z "$DISPLAY" ]; then (Xvfb :99 >/dev/null 2>&1 &); export DISPLAY=:99; fi
    export PATH=$PWD/stubs/Browser:$PATH
    mono CTMsgWorkerConsole/src/$OUT/CTMsgWorkerConsole.exe ;;
  utils)
    layout
    cd "$RUN" && mono ../CTMPUtils/src/$OUT/CTMPUtils.exe "${@:2}" ;;
  example)
    layout
    mono RalneNo/example/$OUT/RalneNoExample.exe "${@:2}" ;;
  *)
    sed -n '2,10p' "$0" ;;
esac
