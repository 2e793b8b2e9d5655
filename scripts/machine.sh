#!/usr/bin/env bash
# Sourced by test.sh and start.sh: makes the machine folder (DESIGN.md) and runs from it.
#   "C:\Users\Public\EZFormat"            the add-in's cache folder and the built-in templates
#   "C:\Users\Public\EZFormat\symbol.txt" the file 打开符号txt opens
#   home/Desktop                          HOME (PDF and RIS output; Mono keeps HKCU under it)
# MACHINE names the folder; FRESH=1 empties it first.
root="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
MACHINE="${MACHINE:-$root/.machine}"
[ "${FRESH:-0}" = 1 ] && rm -rf "$MACHINE"
mkdir -p "$MACHINE/home/Desktop" "$MACHINE/C:\\Users\\Public\\EZFormat"
for f in "$root"/src/*.dotm; do
  [ -e "$f" ] && cp "$f" "$MACHINE/C:\\Users\\Public\\EZFormat/"
done
[ -e "$root/src/symbol.txt" ] && cp "$root/src/symbol.txt" "$MACHINE/C:\\Users\\Public\\EZFormat\\symbol.txt"
export HOME="$MACHINE/home"
export PATH="$root/stubs/bin:$PATH"
cd "$MACHINE"
