#!/bin/sh
# Stand-in for the install's Zip\zipdata.php <folder>: zips the folder's contents into <folder>.zip,
# entries relative to the folder.
dir=$(printf '%s' "$1" | sed 's:\\:/:g')
rm -f "$dir.zip"
cd "$dir" && exec zip -qr "$dir.zip" .
