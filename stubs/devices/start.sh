#!/usr/bin/env bash
# Starts the device stand-ins of this folder and prints the environment a program needs to reach
# them (use: eval "$(bash stubs/devices/start.sh ...)"). Arguments, any number:
#   freezer=N[:UNITS]  freezers on /dev/ttyUSBN (UNITS as in freezer.py)
#   incubator=N        CO2 incubator on /dev/ttyUSBN
#   shaker=N[:FLAGS]   shaker on /dev/ttyUSBN (FLAGS as in shaker.py)
#   uc=PORT[:CONFIG][:FIRMWARE]  universal controller on TCP 127.0.0.1:PORT (CONFIG: a UC config
#                      file; FIRMWARE as in uc.py, e.g. S41i/1/1/2)
#   stop [ARGS]        stops the stand-ins named by ARGS (all of this run folder without ARGS)
# A stand-in already running on that link or port is left as it is. Each serial stand-in is a socat
# pty pair, one end linked as /dev/ttyUSBN, the stand-in on the other; Mono's SerialPort opens the
# pty through the LD_PRELOAD library modemctl.so, built here with gcc. Run folder: $DEVICES_RUN.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run=${DEVICES_RUN:-/tmp/stub-devices-$(printf %s "$here" | cksum | cut -d" " -f1)}
mkdir -p "$run"
lib=$run/modemctl.so
if [ ! -f "$lib" ] || [ "$here/modemctl.c" -nt "$lib" ]; then
  gcc -shared -fPIC -O2 -o "$lib.$$" "$here/modemctl.c" -ldl && mv "$lib.$$" "$lib"
fi

alive() { [ -f "$1" ] && kill -0 $(cat "$1") 2>/dev/null; }

stop_one() {
  if [ -f "$1" ]; then kill $(cat "$1") 2>/dev/null || true; rm -f "$1"; fi
}

wait_for() {
  for _ in $(seq 100); do [ -e "$1" ] && return 0; sleep 0.05; done
  echo "start.sh: $1 did not appear" >&2; return 1
}

start_serial() {  # kind, number, argument
  local key=tty$2 pid=$run/tty$2.pid
  alive "$pid" && return 0
  stop_one "$pid"
  rm -f "/dev/ttyUSB$2" "$run/$key" "$run/$key.ready"
  socat "pty,raw,echo=0,link=/dev/ttyUSB$2" "pty,raw,echo=0,link=$run/$key" </dev/null >>"$run/$key.log" 2>&1 &
  echo $! >"$pid"
  wait_for "$run/$key" && wait_for "/dev/ttyUSB$2"
  STUB_READY=$run/$key.ready python3 "$here/$1.py" "$run/$key" $3 </dev/null >>"$run/$key.log" 2>&1 &
  echo "$(cat "$pid") $!" >"$pid"
  wait_for "$run/$key.ready"
}

start_uc() {  # port, config
  local pid=$run/tcp$1.pid
  alive "$pid" && return 0
  rm -f "$run/tcp$1.ready"
  STUB_READY=$run/tcp$1.ready python3 "$here/uc.py" "$1" $2 </dev/null >>"$run/tcp$1.log" 2>&1 &
  echo $! >"$pid"
  wait_for "$run/tcp$1.ready"
}

stopping=
[ "${1:-}" = stop ] && { stopping=1; shift; }
if [ -n "$stopping" ] && [ $# -eq 0 ]; then
  for pid in "$run"/*.pid; do [ -e "$pid" ] && stop_one "$pid"; done
fi
for arg in "$@"; do
  kind=${arg%%=*} value=${arg#*=}
  where=${value%%:*} extra=
  [ "$where" != "$value" ] && extra=${value#*:}
  case $kind in
    freezer|incubator|shaker)
      if [ -n "$stopping" ]; then stop_one "$run/tty$where.pid"; rm -f "/dev/ttyUSB$where"
      else start_serial "$kind" "$where" "$extra"; fi ;;
    uc)
      if [ -n "$stopping" ]; then stop_one "$run/tcp$where.pid"
      else start_uc "$where" "${extra//:/ }"; fi ;;
    *) echo "start.sh: unknown stand-in $arg" >&2; exit 2 ;;
  esac
done
[ -n "$stopping" ] || echo "export LD_PRELOAD=$lib"
