#!/bin/sh
# Stand-in for the install's checkfirewallrule.bat "<rule>": exit 0 when the rule is on.
grep -qix yes "$(dirname "$0")/firewall/$1" 2>/dev/null
