#!/usr/bin/env bash
# Builds the program and its stand-ins, and runs them.
#   ./run.sh test                      build everything and run all tests (under Xvfb)
#   ./run.sh start                     the program with the radio and robot stand-in on /dev/ttyUSB0
#   ./run.sh vision W H COG_X COG_Y N  the vision program's stand-in, after Conn-RoboRelm
set -eu
cd "$(dirname "$0")"
out=stubs/bin
config=Debug

build() {
    mkdir -p "$out"
    gcc -shared -fPIC -O2 -o "$out/libserialshim.so" stubs/serialshim.c -ldl
    gcc -shared -fPIC -O2 -o "$out/libkernel32.so" stubs/kernel32.c
    dotnet build -nologo -v q -c $config "$1"
}

# Runs a command with the serial adapter shim and the kernel32 replacement.
with_stubs() {
    LD_PRELOAD="$PWD/$out/libserialshim.so" LD_LIBRARY_PATH="$PWD/$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all "$@"
}

case "${1:-}" in
test)
    build tests/XBEEPCDIYRemote.Tests.vbproj
    runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
    export XDG_DATA_HOME
    XDG_DATA_HOME=$(mktemp -d)   # where Mono keeps the tests' user settings
    with_stubs xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/$config/net48/XBEEPCDIYRemote.Tests.dll -noshadow -parallel none
    ;;
start)
    build stubs/RadioRobot/RadioRobot.vbproj
    socat pty,raw,echo=0,link=/dev/ttyUSB0 pty,raw,echo=0,link=/tmp/xbee-robot & socat=$!
    trap 'kill $socat 2>/dev/null' EXIT
    while [ ! -e /tmp/xbee-robot ] || [ ! -e /dev/ttyUSB0 ]; do sleep 0.1; done
    with_stubs mono src/bin/$config/net48/XBEEPCDIYRemote.exe & program=$!
    mono stubs/RadioRobot/bin/$config/net48/RadioRobot.exe /tmp/xbee-robot || true
    wait $program
    ;;
vision)
    shift
    build stubs/VisionClient/VisionClient.vbproj
    mono stubs/VisionClient/bin/$config/net48/VisionClient.exe "$@"
    ;;
*)
    sed -n '3,5p' "$0"
    exit 2
    ;;
esac
