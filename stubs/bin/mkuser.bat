#!/bin/sh
# Stand-in for the install's mkuser.bat <user> <password> ["<comment>"]: records its call as a line
# in the file that STUB_CALLS names, and makes the local user in the folder that ACCOUNT_STATE_DIR
# names (see stubs/DirectoryEntry.vb).
[ -z "$STUB_CALLS" ] || echo "$(basename "$0") $*" >> "$STUB_CALLS"
mkdir -p "$ACCOUNT_STATE_DIR/user" && touch "$ACCOUNT_STATE_DIR/user/$1"
