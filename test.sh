#!/usr/bin/env bash
# Собирает решение и прогоняет все тесты (net48 под Mono, формы под Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
# Тесты категории SqlServer ждут заменителя SQL Server (stubs/SqlServer) и пока не запускаются.
xvfb-run -a dotnet test GaldaTix.sln --filter "Category!=SqlServer" "$@"
