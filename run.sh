#!/usr/bin/env bash
# Runs the parts on this machine under Mono (see README.md):
#   ./run.sh service          builds, lays out the home folder under .run/, sets the registry values,
#                             starts the peer replacement on 127.0.0.1:8765 and the service
#   ./run.sh stop             stops the service and the peer replacement
#   ./run.sh console          starts the console (under Xvfb on :99 when there is no DISPLAY)
#   ./run.sh utils [-i|-u]    runs CTMPUtils in .run/
#   ./run.sh example WEB FILE runs RalneNo's example
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
RUN=$PWD/.run HOME_DIR=$PWD/.run/home HOST=$PWD/.run/host PEER=$PWD/.run/peer
OUT=bin/Debug/net48 REG=/etc/mono/registry/LocalMachine/software

layout() {
  dotnet build BackEnd.sln -nologo -v q >/dev/null
  mkdir -p "$HOME_DIR/bin" "$HOME_DIR/BaseRemoteFiles" "$HOST/Inst1/Routines" "$HOST/Development/Bin" \
    "$PEER" "$REG/obvezo/msgpeerforphp" "$REG/routinehoststandin"
  cp 001_CTMsgWorker/src/$OUT/*.exe 001_CTMsgWorker/src/$OUT/*.dll 003_RalneNo/src/$OUT/RalneNo.dll "$HOME_DIR/bin/"
  cp -n 001_CTMsgWorker/src/MsgPeerService.Config "$HOME_DIR/bin/"
  cp -n 002_CTMsgWorkerConsole/src/BaseRemoteFiles/CTMPConfig.php "$HOME_DIR/BaseRemoteFiles/"
  echo "<values><value name=\"CTMPPHP_HOME\" type=\"string\">$HOME_DIR</value></values>" \
    > "$REG/obvezo/msgpeerforphp/values.xml"
  echo "<values><value name=\"Home\" type=\"string\">$HOST</value>" \
    "<value name=\"ActorsGroup\" type=\"string\">CTSIPC_Actors</value>" \
    "<value name=\"CliUsersGroup\" type=\"string\">CTSIPC_CliUsers</value>" \
    "<value name=\"AdminsGroup\" type=\"string\">CTSIPC_Admins</value></values>" \
    > "$REG/routinehoststandin/values.xml"
}

case "$1" in
  service)
    layout
    # The peer starts out configured with the credentials of the shipped MsgPeerService.Config, as
    # the console's Configure Remote Directory would leave it.
    [ -f "$PEER/CTMPConfig.php" ] || printf 'uploaddir = uploads\nusername = obvezo\npassword = YOUR_PASSWORD\n' > "$PEER/CTMPConfig.php"
    nohup mono stubs/PeerSite/$OUT/PeerSite.exe 8765 "$PEER" > "$RUN/peer.log" 2>&1 &
    echo $! > "$RUN/peer.pid"
    mono-service -l:"$RUN/service.lock" -d:"$HOME_DIR/bin" "$HOME_DIR/bin/CTMsgWorker.exe"
    echo "Service started; home $HOME_DIR, peer files in $PEER, requests go into $PEER/requests" ;;
  stop)
    kill "$(cat "$RUN/service.lock")" "$(cat "$RUN/peer.pid")" ;;
  console)
    layout
    if [ -z "$DISPLAY" ]; then (Xvfb :99 >/dev/null 2>&1 &); export DISPLAY=:99; fi
    mono 002_CTMsgWorkerConsole/src/$OUT/CTMsgWorkerConsole.exe ;;
  utils)
    layout
    cd "$RUN" && mono ../004_CTMPUtils/src/$OUT/CTMPUtils.exe "${@:2}" ;;
  example)
    layout
    mono 003_RalneNo/example/$OUT/RalneNoExample.exe "${@:2}" ;;
  *)
    sed -n '2,8p' "$0" ;;
esac
