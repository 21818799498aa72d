#!/usr/bin/env bash
# Builds the agent and its stand-ins, sets up the host, starts the directory stand-in and the
# central server stand-in, then runs the agent as a service with mono-service until Ctrl-C.
here=$(cd "$(dirname "$0")" && pwd)
set -e
dotnet build "$here/CentralServer/CentralServer.vbproj" -nologo -v q
. "$here/setup-host.sh"
"$here/Directory/start-directory.sh"
server=$here/CentralServer/bin/Debug/net48
agent=$here/../src/bin/Debug/net48
mono "$server/CentralServer.exe" "${CENTRAL_SERVER_DATA:-$server/data}" &
trap 'kill $! 2>/dev/null; kill "$(cat /tmp/agent-directory/slapd.pid)" 2>/dev/null' EXIT
sleep 2
cd "$agent"
echo "Agent logs: $agent/logs   database: $agent/App_Data/PasswordstateAgent.db"
mono-service --no-daemon PasswordstateAgent.exe
