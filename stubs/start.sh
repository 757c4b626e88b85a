#!/bin/bash
# Runs the program under Mono and Xvfb with the stand-ins for the instrument's devices: the native
# DLLs (stubs/native, mapped in src/App.config), COM3 with the sensor stand-in (stubs/sensor), the
# host ports COM2 (RS-232) and COM4 (USB), whose other ends COM2-host and COM4-host are for a user's
# terminal, and the OS registry keys.
# usage: stubs/start.sh [PROGRAM_FOLDER] [program arguments...]
#        stubs/start.sh --devices-only [PROGRAM_FOLDER] [COMMAND...]
#          sets up the stand-ins only, then runs COMMAND with them (or waits until stopped)
# PROGRAM_FOLDER defaults to src/bin/Debug/net48. The ports are made in $INSTRUMENT_PORTS (default
# PROGRAM_FOLDER, the program's working directory); the stand-ins' files are in $INSTRUMENT_STUBS
# (default /SDMemory/PRILATEC/stubs). mkdir /USBDisk plugs in a USB disk.
set -e
caller=$PWD
root=$(cd "$(dirname "$0")/.." && pwd)
devicesonly=
if [ "$1" = --devices-only ]; then devicesonly=1; shift; fi
bin=$root/src/bin/Debug/net48
if [ -n "$1" ] && [ -d "$1" ]; then bin=$1; shift; fi
bin=$(cd "$bin" && pwd)
export INSTRUMENT_STUBS=${INSTRUMENT_STUBS:-/SDMemory/PRILATEC/stubs}
export INSTRUMENT_PORTS=${INSTRUMENT_PORTS:-$bin}
export MONO_IOMAP=all
# stubs/services stands in for the OS command the program runs to start and stop telnet
export PATH=$root/stubs:$PATH
mkdir -p "$INSTRUMENT_STUBS" "$INSTRUMENT_PORTS"
# stubs/softwareupdate stands in for the updater the program starts from \SDMemory\Tools
mkdir -p /SDMemory/Tools && ln -sf "$root/stubs/softwareupdate" "/SDMemory/Tools/Software Update.exe" 2>/dev/null || true

# the native stand-in library, next to the exe where the dllmap entries find it; preloaded, it
# lets Mono's SerialPort open the pseudo-terminals
lib=$bin/libinstrumentstubs.so
if [ ! -e "$lib" ] || [ -n "$(find "$root/stubs/native" -name '*.c' -newer "$lib")" ]; then
    gcc -shared -fPIC -O2 -Wl,-soname,libinstrumentstubs.so -o "$lib.new" "$root"/stubs/native/*.c -ldl && mv "$lib.new" "$lib"
fi
sensor=$root/stubs/sensor/bin/Debug/net48/sensor.exe
if [ ! -e "$sensor" ] || [ "$root/stubs/sensor/sensor.vb" -nt "$sensor" ]; then
    dotnet build -nologo -v q "$root/stubs/sensor/sensor.vbproj" >&2
fi
export LD_PRELOAD=$lib
# and found there by the dllmap entries from any working directory (the test host's too)
export LD_LIBRARY_PATH=$bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}

cd "$INSTRUMENT_STUBS"
[ -e ftdi-adapters ] || printf '%s\n' '# USB-serial adaptors plugged in, "serial description" a line: delete or # a line to unplug it' \
    'FT000001 US232R' 'FT000002 FT232R' 'FT000003 USB-RS232 Cable' 'FT000004 Chipi-X' > ftdi-adapters
[ -e sensor-angle ] || echo 0 > sensor-angle
mono "$sensor" --registry

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
cd "$INSTRUMENT_PORTS"
rm -f COM2 COM3 COM4 COM2-host COM4-host
socat PTY,link=COM3,rawer,echo=0 EXEC:"mono $sensor" 2>>"$INSTRUMENT_STUBS/sensor.log" &
pids+=($!)
for port in COM2 COM4; do
    socat PTY,link=$port,rawer,echo=0 PTY,link=$port-host,rawer,echo=0 &
    pids+=($!)
done
for port in COM3 COM2 COM2-host COM4 COM4-host; do
    for i in $(seq 50); do [ -e $port ] && break; sleep 0.1; done
    [ -e $port ] || { echo "socat made no $port" >&2; exit 1; }
    # held open so that the pseudo-terminal outlives the program closing and reopening the port
    sleep infinity <>$port &
    pids+=($!)
done

cd "$bin"
if [ -n "$devicesonly" ]; then
    if [ $# -gt 0 ]; then cd "$caller"; set +e; "$@"; exit; fi
    echo "device stand-ins running (ports in $INSTRUMENT_PORTS, files in $INSTRUMENT_STUBS); Ctrl-C stops them" >&2
    sleep infinity & pids+=($!); wait $!
elif [ -n "$DISPLAY" ]; then
    mono --debug PRILATEC.exe "$@"
else
    xvfb-run -a -s "-screen 0 800x600x24" mono --debug PRILATEC.exe "$@"
fi
