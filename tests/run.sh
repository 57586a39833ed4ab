#!/bin/bash
# The test command: builds and starts the site (scripts/start.sh), loads the tests' own data
# (tests/seed.sql), builds the tests and runs them with xunit's console runner under mono.
set -e
cd "$(dirname "$0")/.."
bash scripts/start.sh
PGPASSWORD=pharmacy psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U pharmacy pharmacy -f tests/seed.sql
dotnet build tests/Tests.vbproj -nologo -v q
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/Tests.dll -noshadow "$@"
