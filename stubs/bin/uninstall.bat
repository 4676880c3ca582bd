#!/bin/sh
# Stand-in for the install's uninstall.bat, which removes a V1 release's applications: records
# its call as a line in the file that STUB_CALLS names, and succeeds.
[ -z "$STUB_CALLS" ] || echo "$(basename "$0") $*" >> "$STUB_CALLS"
