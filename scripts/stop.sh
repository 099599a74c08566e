#!/usr/bin/env bash
# Stops what scripts/start.sh started, by the PIDs it recorded in run/.
# With arguments (nginx, fastcgi, mariadb) it stops only those.
set -uo pipefail

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN="$ROOT/run"

stop() { # stop NAME PATTERN
  local f="$RUN/$1.pid" pid
  [ -s "$f" ] || return 0
  pid="$(cat "$f")"
  if [ -r "/proc/$pid/cmdline" ] && tr '\0' ' ' <"/proc/$pid/cmdline" | grep -q "$2"; then
    echo "stop: $1 (pid $pid)"
    kill "$pid" 2>/dev/null
    for i in $(seq 60); do [ -d "/proc/$pid" ] || break; sleep 0.5; done
    if [ -d "/proc/$pid" ]; then kill -9 "$pid" 2>/dev/null; sleep 0.5; fi
  fi
  rm -f "$f"
}

names=("$@"); [ ${#names[@]} -gt 0 ] || names=(nginx fastcgi mariadb)
for n in "${names[@]}"; do
  case "$n" in
    nginx) stop nginx nginx ;;
    fastcgi) stop fastcgi fastcgi-mono-server4 ;;
    mariadb) stop mariadb mariadbd ;;
    *) echo "stop: unknown service $n" >&2 ;;
  esac
done
exit 0
