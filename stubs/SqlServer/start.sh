#!/usr/bin/env bash
# Замена MS SQL Server: запуск для тестов и программ. Подключайте через source, чтобы получить
# NTLM_USER_FILE (вход по проверке подлинности Windows):
#   . stubs/SqlServer/start.sh         запустить, если порт ещё не отвечает
#   stubs/SqlServer/start.sh stop      остановить запущенный этим сценарием экземпляр
# Настройки (переменные окружения): SQLSERVER_DATA — папка баз (~/.local/share/GaldaTix/SqlServer),
# SQLSERVER_PORT — порт (1433), NTLM_USER_FILE — учётные записи Windows (ДОМЕН:пользователь:пароль;
# если не задан, создаётся в папке баз для текущего пользователя), SQLSERVER_SA_PASSWORD.
_sql_dir="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
export SQLSERVER_DATA="${SQLSERVER_DATA:-$HOME/.local/share/GaldaTix/SqlServer}"
export SQLSERVER_PORT="${SQLSERVER_PORT:-1433}"
mkdir -p "$SQLSERVER_DATA"
_sql_pid="$SQLSERVER_DATA/server.pid"

if [ "${1:-}" = "stop" ]; then
  if [ -f "$_sql_pid" ]; then
    kill "$(cat "$_sql_pid")" 2>/dev/null || true
    rm -f "$_sql_pid"
  fi
  return 0 2>/dev/null || exit 0
fi

if [ -z "${NTLM_USER_FILE:-}" ]; then
  export NTLM_USER_FILE="$SQLSERVER_DATA/ntlm_users"
  if [ ! -f "$NTLM_USER_FILE" ]; then
    # Домен — имя машины, как его дает Environment.UserDomainName под Mono (в том же регистре).
    echo "$(hostname -s):$(id -un):$(head -c 12 /dev/urandom | base64 | tr -dc 'A-Za-z0-9')" > "$NTLM_USER_FILE"
    chmod 600 "$NTLM_USER_FILE"
  fi
fi
export SQLSERVER_ADMINS="${SQLSERVER_ADMINS:-$(head -n 1 "$NTLM_USER_FILE" | awk -F: '{print $1 "\\" $2}')}"

if ! (echo > "/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null; then
  _sql_exe="$_sql_dir/bin/Debug/net48/SqlServer.exe"
  [ -f "$_sql_exe" ] || dotnet build "$_sql_dir/SqlServer.csproj" -v q -nologo >/dev/null
  nohup mono "$_sql_exe" >> "$SQLSERVER_DATA/server.log" 2>&1 &
  echo $! > "$_sql_pid"
  for _i in $(seq 100); do
    (echo > "/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null && break
    sleep 0.2
  done
fi
echo "SQL Server (замена) на порту $SQLSERVER_PORT, базы в $SQLSERVER_DATA; NTLM_USER_FILE=$NTLM_USER_FILE"
