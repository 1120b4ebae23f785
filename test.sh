#!/usr/bin/env bash
# Собирает решение и прогоняет все тесты (net48 под Mono, формы под Xvfb).
# Тесты категории SqlServer идут на замене SQL Server (stubs/SqlServer) с чистой папкой баз.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build GaldaTix.sln -nologo -v q
export SQLSERVER_DATA="$(mktemp -d)"
unset NTLM_USER_FILE
. stubs/SqlServer/start.sh
trap 'stubs/SqlServer/start.sh stop; rm -rf "$SQLSERVER_DATA"' EXIT
xvfb-run -a dotnet test GaldaTix.sln --no-build "$@"
