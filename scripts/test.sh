#!/usr/bin/env bash
# Builds BeldeTix, starts it (scripts/start.sh), builds and runs the tests against it, and stops what it started.
# Ends with one line "N passed, N failed"; exits non-zero when a test fails.
set -uo pipefail

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN="$ROOT/run"
cd "$ROOT"
export MONO_IOMAP=all

# the services that are not running now are the ones this run starts, and stops at the end
started=()
for s in nginx:nginx fastcgi:fastcgi-mono-server4 mariadb:mariadbd; do
  n="${s%%:*}"; f="$RUN/$n.pid"
  if ! { [ -s "$f" ] && [ -r "/proc/$(cat "$f")/cmdline" ] && tr '\0' ' ' <"/proc/$(cat "$f")/cmdline" | grep -q "${s#*:}"; }; then
    started+=("$n")
  fi
done
cleanup() { [ ${#started[@]} -eq 0 ] || bash "$ROOT/scripts/stop.sh" "${started[@]}"; started=(); }
trap cleanup EXIT
finish() { cleanup; echo "$1"; exit "$2"; }   # the totals line comes last

if ! bash scripts/start.sh; then
  echo "test: scripts/start.sh failed" >&2
  finish "0 passed, 1 failed" 1
fi

PROJ="tests/BeldeTix.Tests/BeldeTix.Tests.vbproj"
echo "test: building $PROJ"
dotnet build "$PROJ" -nologo -v q -clp:ErrorsOnly || finish "0 passed, 1 failed" 1

NUGET="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')"
RUNNER="${NUGET%/}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
OUT="$RUN/test-output.txt"
# -noappdomain: Mono can hang unloading the tests' AppDomain once they have finished; the time limit is a
# last guard against a runner that hangs after printing its summary (timeout's 124 then counts as done)
timeout -k 30 45m mono "$RUNNER" tests/BeldeTix.Tests/bin/BeldeTix.Tests.dll -noshadow -noappdomain "$@" 2>&1 | tee "$OUT"
rc=${PIPESTATUS[0]}
[ "$rc" -eq 124 ] && grep -q "TEST EXECUTION SUMMARY" "$OUT" && rc=0

# the runner's summary: "Total: 3, Errors: 0, Failed: 1, Skipped: 0" (Errors: failures outside a test)
read -r total errors failed skipped <<<"$(sed -n \
  's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$OUT" | tail -1)"
[ -n "${total:-}" ] || finish "0 passed, 1 failed" 1
passed=$((total - failed - skipped))
failed=$((failed + errors))
line="$passed passed, $failed failed"; [ "$skipped" -eq 0 ] || line="$line, $skipped skipped"
[ "$rc" -eq 0 ] && [ "$failed" -eq 0 ] && finish "$line" 0
finish "$line" 1
