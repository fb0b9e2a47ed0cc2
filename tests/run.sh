#!/usr/bin/env bash
# Builds everything, then runs the tests inside two network namespaces of this run's own, joined
# to each other by one veth pair and to nothing else. The device stand-in plays the devices in
# tests/devices.txt in one; the tests run in the other, so a scan or an update stays between them.
# Needs root (ip netns) and iproute2.
set -euo pipefail
cd "$(dirname "$0")/.."

dotnet build --disable-build-servers tests/BravaNix.Tests/BravaNix.Tests.vbproj
dotnet build --disable-build-servers stubs/DeviceStandIn/DeviceStandIn.vbproj

RUN="bnx$$"
DEVICE_NS="$RUN-dev"
TEST_NS="$RUN-test"
STANDIN_PID=""
STANDIN_LOG="$(mktemp)"

cleanup() {
    if [ -n "$STANDIN_PID" ]; then
        kill "$STANDIN_PID" 2>/dev/null || true
        wait "$STANDIN_PID" 2>/dev/null || true
    fi
    ip netns del "$DEVICE_NS" 2>/dev/null || true
    ip netns del "$TEST_NS" 2>/dev/null || true
    rm -f "$STANDIN_LOG"
}
trap cleanup EXIT

ip netns add "$DEVICE_NS"
ip netns add "$TEST_NS"
ip link add "$RUN-d" netns "$DEVICE_NS" type veth peer name "$RUN-t" netns "$TEST_NS"
ip -n "$DEVICE_NS" addr add 192.0.2.1/24 dev "$RUN-d"
ip -n "$TEST_NS" addr add 192.0.2.2/24 dev "$RUN-t"
for pair in "$DEVICE_NS $RUN-d" "$TEST_NS $RUN-t"; do
    set -- $pair
    ip -n "$1" link set lo up
    ip -n "$1" link set "$2" up
    ip -n "$1" route add default dev "$2"
done

mapfile -t DEVICES < <(grep -v '^#' tests/devices.txt)
ip netns exec "$DEVICE_NS" dotnet stubs/DeviceStandIn/bin/Debug/net10.0/DeviceStandIn.dll "${DEVICES[@]}" >"$STANDIN_LOG" 2>&1 &
STANDIN_PID=$!
for _ in $(seq 100); do
    grep -q '^Playing' "$STANDIN_LOG" && break
    kill -0 "$STANDIN_PID" 2>/dev/null || { cat "$STANDIN_LOG"; exit 1; }
    sleep 0.2
done

status=0
ip netns exec "$TEST_NS" env BRAVANIX_TEST_INTERFACE="$RUN-t" \
    dotnet test --no-build tests/BravaNix.Tests/BravaNix.Tests.vbproj | tee "$STANDIN_LOG.test" || status=$?
echo "== device stand-in =="
cat "$STANDIN_LOG"
# The closing line: counts from dotnet test's summary.
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/tests: \2 passed, \1 failed/p' "$STANDIN_LOG.test" | tail -n 1
rm -f "$STANDIN_LOG.test"
exit "$status"
