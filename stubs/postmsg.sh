#!/bin/sh
# Posts a message into a named message queue of the coredll stand-in (the phone's OS), as another
# program on the phone would: stubs/postmsg.sh QUEUE MESSAGE FLAGS
# The message is a POWER_BROADCAST: MESSAGE, FLAGS and a zero length, each 32-bit little-endian
# (numbers may be given as 0x...). It lands in $COREDLL_STATE/queues/QUEUE (default ~/.coredll),
# where the program that holds the queue open picks it up; with nobody holding it, it is lost.
[ $# -eq 3 ] || { echo "usage: $0 QUEUE MESSAGE FLAGS" >&2; exit 2; }
dir="${COREDLL_STATE:-$HOME/.coredll}/queues/$1"
mkdir -p "$dir" || exit 1
le32() {
    v=$(($1))
    for s in 0 8 16 24; do printf "\\$(printf %03o $((v >> s & 255)))"; done
}
tmp="$dir/.$$"
{ le32 "$2"; le32 "$3"; le32 0; } > "$tmp" && mv "$tmp" "$dir/$(date +%s%N)-$$"
