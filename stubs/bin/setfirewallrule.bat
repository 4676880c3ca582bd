#!/bin/sh
# Stand-in for the install's setfirewallrule.bat "<rule>" yes|no: keeps each rule's state as a file
# under firewall/ beside this script.
dir=$(dirname "$0")/firewall
mkdir -p "$dir" && printf '%s\n' "$2" > "$dir/$1"
