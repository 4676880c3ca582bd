#!/bin/sh
# Stand-in for the install's Zip\unzipdata.php <folder>: unzips <folder>.zip into <folder>.
dir=$(printf '%s' "$1" | sed 's:\\:/:g')
exec unzip -qo "$dir.zip" -d "$dir"
