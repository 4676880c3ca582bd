#!/bin/sh
# Stand-in for the install's createFENNOTIXGroup.bat: records its call as a line in the file that
# STUB_CALLS names, and makes the local group "FENNOTIX Users" in the folder that ACCOUNT_STATE_DIR
# names (see stubs/DirectoryEntry.vb).
[ -z "$STUB_CALLS" ] || echo "$(basename "$0") $*" >> "$STUB_CALLS"
mkdir -p "$ACCOUNT_STATE_DIR/group" && touch "$ACCOUNT_STATE_DIR/group/FENNOTIX Users"
