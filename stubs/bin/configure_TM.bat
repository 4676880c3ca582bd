#!/bin/sh
# Stand-in for the install's configure_TM.bat, which configures the server: records its call as a
# line in the file that STUB_CALLS names and, as cmd would for "> <log> 2>&1", in the log file
# (its backslashes made slashes).
[ -z "$STUB_CALLS" ] || echo "$(basename "$0") $*" >> "$STUB_CALLS"
[ "$1" = ">" ] && exec > "$(printf %s "$2" | tr '\\' /)" 2>&1
echo "$(basename "$0") $*"
