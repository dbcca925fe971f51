#!/usr/bin/env bash
# Stand-in for a Windows machine: lays out what is missing of Windows' folders under ROOT and runs
# EXE (default: the built uninstaller) under Mono, with the registry kept in ROOT/registry.
# Usage: start.sh ROOT [EXE [ARGS...]]
set -e
here=$(cd "$(dirname "$0")" && pwd)
[ $# -ge 1 ] || { echo "usage: $0 ROOT [EXE [ARGS...]]" >&2; exit 2; }
mkdir -p "$1"
root=$(cd "$1" && pwd)
exe=${2:-$here/../../src/bin/Debug/net48/Agent_Uninstall.exe}
shift $(($# < 2 ? $# : 2))
win=$root/Windows
mkdir -p "$win/Temp" "$win/System32" "$win/Microsoft.NET/Framework/v4.0.30319" \
  "$root/ProgramData" "$root/Program Files" "$root/Program Files (x86)" "$root/registry"
[ -e "$win/TEMP" ] || ln -s Temp "$win/TEMP"
for f in System32/CMD.exe System32/netsh.exe System32/Regsvr32.exe Microsoft.NET/Framework/v4.0.30319/installutil.exe; do
  [ -e "$win/$f" ] || cp "$here/command" "$win/$f"
done
export windir=$win Windir=$win WINDIR=$win SystemDrive=$root \
  ProgramData=$root/ProgramData programdata=$root/ProgramData \
  ALLUSERSPROFILE=$root/ProgramData allusersprofile=$root/ProgramData \
  ProgramFiles="$root/Program Files" PATH="$win/System32:$PATH" \
  MONO_IOMAP=all MONO_REGISTRY_PATH=$root/registry
exec env "ProgramFiles(x86)=$root/Program Files (x86)" mono "$exe" "$@"
