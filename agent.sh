#!/usr/bin/env bash
# Starts or stops the agent from the install root (deploy/, laid out by the build) under
# mono-service, inside a network namespace made for the run: its SSDP and mDNS code sends
# multicast on every interface, and nothing may leave this machine.
#   bash agent.sh start   |   bash agent.sh stop   |   bash agent.sh exec <command...>
#   bash agent.sh cloud <url>   points the agent's cloud settings (AgentServicesURL, RenlaNiaURL in the
#                               database) at the cloud services, e.g. the stand-in in stubs/CloudStandIn
set -euo pipefail
root="$(cd "$(dirname "$0")" && pwd)/deploy"
ns="${MICAS_NETNS:-micas}"
case "${1:-}" in
  start)
    ip netns add "$ns" 2>/dev/null || true
    ip netns exec "$ns" ip link set lo up
    ip netns exec "$ns" ip route replace 224.0.0.0/4 dev lo
    # The agent answers SSDP once per interface address that is up and not loopback: a veth pair
    # whose two ends both stay in the namespace gives it one, and nothing it sends can leave.
    if ! ip netns exec "$ns" ip link show micas0 >/dev/null 2>&1; then
      ip netns exec "$ns" ip link add micas0 type veth peer name micas1
      ip netns exec "$ns" ip addr add 10.254.0.1/24 dev micas0
      ip netns exec "$ns" ip link set micas0 up
      ip netns exec "$ns" ip link set micas1 up
    fi
    mkdir -p "$root/eventlog"
    # mono-service won't start while the lock file is there, even when its process is gone.
    if [ -f "$root/agent.lock" ] && ! kill -0 "$(cat "$root/agent.lock")" 2>/dev/null; then rm -f "$root/agent.lock"; fi
    MONO_EVENTLOG_TYPE="local:$root/eventlog" MONO_IOMAP=all \
      ip netns exec "$ns" mono-service -l:"$root/agent.lock" -d:"$root/bin" --no-daemon RenlaNia.MICASAgent.exe \
      >"$root/agent.out" 2>&1 &
    echo "agent starting in namespace $ns; web UI: bash agent.sh exec curl http://127.0.0.1:8080/"
    ;;
  stop)
    kill -TERM "$(cat "$root/agent.lock")"
    ;;
  exec)
    shift; exec ip netns exec "$ns" "$@"
    ;;
  cloud)
    python3 - "$2" <<'PY'
import sqlite3, sys
db = sqlite3.connect("/usr/share/Contoso/MICAS Agent/micas-agent.sdf", timeout=10)
db.execute("UPDATE System SET AgentServicesURL = ?, RenlaNiaURL = ?", (sys.argv[1], sys.argv[1]))
db.commit()
PY
    ;;
  *) echo "usage: $0 start|stop|exec <command...>|cloud <url>"; exit 2 ;;
esac
