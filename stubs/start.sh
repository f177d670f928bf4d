#!/usr/bin/env bash
# Starts one of the kit's programs on this Linux machine under Mono:
#   stubs/start.sh config                       the configuration program (QuaveTo.exe)
#   stubs/start.sh server [seconds [setpoint]]  the plug-in run through AppWrapper (DANSrv.exe)
#   stubs/start.sh install [arguments]          the OPC proxy installer (OpcCoreComponentsInstall.exe)
# The working folder is RUN_DIR (default run/). Stand-ins for what Windows would have: the C: drive
# as folders in RUN_DIR, COM ports as links to the stand-in instrument's pseudo-terminals.
# test.sh sources this file for the same set-up.
top=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN_DIR=${RUN_DIR:-$top/run}
KIT='C:/Program Files/Example Labs/RS232 Device Interface Kit'
QUAVETO=$top/QuaveTo/src/bin/Debug/net48/QuaveTo.exe
DANSRV=$top/DANSrv/src/bin/Debug/net48/DANSrv.exe
INSTALLER=$top/OpcCoreComponentsInstall/src/bin/Debug/net48/OpcCoreComponentsInstall.exe
REGSVR32=$top/stubs/regsvr32/bin/Debug/net48/regsvr32.exe
INSTRUMENT=$top/stubs/SerialDevice/bin/Debug/net48/SerialDevice.exe
PTYSHIM=$top/stubs/bin/ptyshim.so

ensure_packages() {
  local missing=()
  command -v mono >/dev/null || missing+=(mono-complete)
  command -v Xvfb >/dev/null || missing+=(xvfb)
  command -v matchbox-window-manager >/dev/null || missing+=(matchbox-window-manager)
  command -v gcc >/dev/null || missing+=(gcc)
  if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
  fi
}

build_all() {
  dotnet build "$top/RS232DeviceInterfaceKit.slnx" -nologo -v q "$@"
}

build_when_needed() {
  local exe
  for exe in "$QUAVETO" "$DANSRV" "$INSTALLER" "$REGSVR32" "$INSTRUMENT"; do
    [ -f "$exe" ] || { build_all; return; }
  done
}

# Lays out the C: drive stand-in in folder $1 without touching what is already there.
# File.Exists is not mapped by MONO_IOMAP, so RS232OPC.xml also gets a link named by its Windows path.
lay_out() {
  mkdir -p "$1/$KIT/Driver Files"
  local win="${KIT//\//\\}\\RS232OPC.xml"
  [ -e "$1/$win" ] || [ -L "$1/$win" ] || ln -s "$KIT/RS232OPC.xml" "$1/$win"
  local f
  for f in "$top"/stubs/*.dcf; do
    [ -e "$1/$KIT/Driver Files/${f##*/}" ] || cp "$f" "$1/$KIT/Driver Files/"
  done
}

# The stand-in regsvr32 where Mono looks for %SystemRoot%\system32\regsvr32.exe, with SystemRoot
# set as on Windows.
install_regsvr32() {
  mkdir -p /Windows/system32 && cp "$REGSVR32" /Windows/system32/regsvr32.exe
  export SystemRoot='c:\Windows'
}

# The modem-line shim for Mono's SerialPort on a pseudo-terminal, built here and never committed.
build_shim() {
  mkdir -p "$top/stubs/bin"
  [ "$PTYSHIM" -nt "$top/stubs/ptyshim.c" ] || gcc -shared -fPIC -O2 -o "$PTYSHIM" "$top/stubs/ptyshim.c" -ldl
  export LD_PRELOAD=$PTYSHIM
}

# The stand-in instrument on COM1 to COM8 in folder $1.
start_instrument() {
  (cd "$1" && exec mono "$INSTRUMENT" COM1 COM2 COM3 COM4 COM5 COM6 COM7 COM8) &
  INSTRUMENT_PID=$!
  sleep 1
}

# A virtual screen when there is none, with a window manager: the forms' Activated events, which
# start their timers, come from it.
start_display() {
  if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:$((90 + RANDOM % 100))
    Xvfb "$DISPLAY" -screen 0 1024x768x24 >/dev/null 2>&1 &
    XVFB_PID=$!
    sleep 1
    matchbox-window-manager >/dev/null 2>&1 &
  fi
}

stop_all() {
  [ -n "${INSTRUMENT_PID:-}" ] && kill "$INSTRUMENT_PID" 2>/dev/null && wait "$INSTRUMENT_PID"
  [ -n "${XVFB_PID:-}" ] && kill "$XVFB_PID" 2>/dev/null
  return 0
}

main() {
  set -e
  local what=${1:-}
  shift || true
  ensure_packages
  build_when_needed
  mkdir -p "$RUN_DIR"
  lay_out "$RUN_DIR"
  build_shim
  export MONO_IOMAP=all
  trap stop_all EXIT
  case "$what" in
    config)
      start_display
      start_instrument "$RUN_DIR"
      (cd "$RUN_DIR" && mono "$QUAVETO") ;;
    server)
      [ -e "$RUN_DIR/$KIT/RS232OPC.xml" ] || cp "$top/stubs/RS232OPC.xml" "$RUN_DIR/$KIT/"
      start_display
      start_instrument "$RUN_DIR"
      (cd "$RUN_DIR" && mono "$DANSRV" "$@") ;;
    install)
      install_regsvr32
      (cd "$RUN_DIR" && mono "$INSTALLER" "$@") ;;
    *)
      echo "usage: stubs/start.sh config|server|install [arguments]" >&2; exit 2 ;;
  esac
}

if [ "${BASH_SOURCE[0]}" = "$0" ]; then main "$@"; fi
