#!/usr/bin/env bash
# Builds and runs the tests under Mono, on a host set up as for the agent, with the directory
# stand-in started; ends with a plain "N passed, N failed" line.
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../stubs/setup-host.sh"
"$here/../stubs/Directory/start-directory.sh" || exit 1
dotnet test "$here/PasswordstateAgent.Tests.vbproj" 2>&1 | tee /tmp/agent-tests.log
status=${PIPESTATUS[0]}
kill "$(cat "${DIRECTORY_RUN:-/tmp/agent-directory}/slapd.pid")" 2>/dev/null
counts=$(grep -oE 'Failed: +[0-9]+, Passed: +[0-9]+' /tmp/agent-tests.log | tail -n 1)
failed=$(echo "$counts" | sed -E 's/Failed: +([0-9]+).*/\1/')
passed=$(echo "$counts" | sed -E 's/.*Passed: +([0-9]+)/\1/')
echo "${passed:-0} passed, ${failed:-0} failed"
exit $status
