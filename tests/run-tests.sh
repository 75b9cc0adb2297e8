#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono; prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build RenlaNia.sln -nologo -v q || exit 1
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
# The tests start the agent and the stand-in printer; their SSDP, mDNS and SNMP stay inside a
# network namespace of the run, whose only way out is a veth pair with both ends inside.
ns=micas-tests
ip netns add "$ns" 2>/dev/null || true
ip netns exec "$ns" ip link set lo up
ip netns exec "$ns" ip route replace 224.0.0.0/4 dev lo
if ! ip netns exec "$ns" ip link show micas0 >/dev/null 2>&1; then
  ip netns exec "$ns" ip link add micas0 type veth peer name micas1
  ip netns exec "$ns" ip addr add 10.254.0.1/24 dev micas0
  ip netns exec "$ns" ip link set micas0 up
  ip netns exec "$ns" ip link set micas1 up
fi
# What a run that crashed left running there (an agent holds port 8080) would answer for this one.
ip netns pids "$ns" | xargs -r kill 2>/dev/null; sleep 1
out="$(mktemp)"
ip netns exec "$ns" mono "$runner" tests/RenlaNia.Tests/bin/Debug/RenlaNia.Tests.dll -parallel none "$@" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
total=$(grep -oE 'Total: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+')
failed=$(grep -oE 'Failed: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+')
errors=$(grep -oE 'Errors: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+')
skipped=$(grep -oE 'Skipped: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+')
rm -f "$out"
total=${total:-0}; failed=$(( ${failed:-0} + ${errors:-0} )); skipped=${skipped:-0}
echo "$(( total - failed - skipped )) passed, $failed failed"
if [ "$rc" -ne 0 ] || [ "$failed" -ne 0 ] || [ "$total" -eq 0 ]; then exit 1; fi
