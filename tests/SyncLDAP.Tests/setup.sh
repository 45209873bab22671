#!/usr/bin/env bash
# The set-up server (tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh) and the private slapd of the 055 tests
# (ldap://127.0.0.1:3899/, dc=vvtest,dc=local: users jdoe and JSmith under ou=people).
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
bash "$(dirname "$0")/../ValvoVex.Net.Ldap.Tests/setup.sh"
