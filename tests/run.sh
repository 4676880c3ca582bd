#!/bin/sh
# Builds every part and runs every test: the tests run in their own PID and network namespaces
# (loopback only), with their own registry (HKLM in MONO_REGISTRY_PATH, HKCU under HOME), file-path
# mapping and X display, one test assembly after another (programs that stop copies of themselves by
# process name would otherwise stop each other's test hosts).
set -u
cd "$(dirname "$0")/.."
dotnet build Suite.sln || exit 1
reg=$(mktemp -d)
log=$(mktemp)
unshare -p -f --mount-proc -n sh -c '
  ip link set lo up
  [ -x tests/start-servers.sh ] && tests/start-servers.sh
  HOME='"$reg"' MONO_IOMAP=all MONO_REGISTRY_PATH='"$reg"' xvfb-run -a dotnet test Suite.sln --no-build -m:1
  echo $? > '"$reg"'/rc
' 2>&1 | tee "$log"
rc=$(cat "$reg/rc" 2>/dev/null || echo 1)
awk -v rc="$rc" '/(Passed|Failed)! +- +Failed:/ { gsub(",", ""); for (i = 1; i <= NF; i++) { if ($i == "Failed:") f += $(i+1); if ($i == "Passed:") p += $(i+1) } }
     END { printf "%d passed, %d failed\n", p, f; exit (f > 0 || p == 0 || rc != 0) }' "$log"
status=$?
rm -rf "$reg" "$log"
exit $status
