#!/usr/bin/env bash
# Собирает решение и прогоняет все тесты (net48 под Mono, формы под Xvfb).
# Тесты категории SqlServer идут на замене SQL Server (stubs/SqlServer) с чистой папкой баз,
# категории Hosts — ещё и на MariaDB, FTP и SMTP (hosts.sh) с чистой папкой данных.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
# Сбой среды Mono в процессе (SIGSEGV) печатает управляемый стек и завершает процесс: без этого Mono собирает
# дамп потоков и вызывает gdb, а зависший так хост служб держит свой порт IPC, и вызовы теста ждут его без конца.
export MONO_DEBUG=no-gdb-backtrace
dotnet build GaldaTix.sln -nologo -v q
export SQLSERVER_DATA="$(mktemp -d)" GALDATIX_HOSTS_DATA="$(mktemp -d)"
unset NTLM_USER_FILE
trap 'stubs/SqlServer/start.sh stop; ./hosts.sh stop; rm -rf "$SQLSERVER_DATA" "$GALDATIX_HOSTS_DATA"' EXIT
. stubs/SqlServer/start.sh
. ./hosts.sh
# -m:1: проекты тестов по очереди (хосты служб в них занимают одни и те же порты IPC)
# Тест, не закончившийся за 15 минут, прерывает прогон своего проекта с его именем в выводе.
xvfb-run -a dotnet test GaldaTix.sln --no-build -m:1 --blame-hang-timeout 15m --blame-hang-dump-type none "$@"
