#!/usr/bin/env bash
# Серверы из пакетов Debian (ставит setup.sh) для тестов и программ: MariaDB (MySQL), FTP (vsftpd),
# SMTP (aiosmtpd, письма складываются в Maildir). Подключайте через source, чтобы получить настройки:
#   . ./hosts.sh         запустить то, что ещё не отвечает, и экспортировать настройки
#   ./hosts.sh stop      остановить запущенные этим сценарием серверы
# Настройки (переменные окружения):
#   GALDATIX_HOSTS_DATA  папка данных серверов (~/.local/share/GaldaTix/hosts)
#   MYSQL_PORT (3306)    MariaDB на 127.0.0.1; GALDATIX_MYSQL_USER (galdatix) и GALDATIX_MYSQL_PASSWORD —
#                        пользователь со всеми правами на базы galdatix%; GALDATIX_MYSQL_DATABASE (galdatix_test)
#   FTP_PORT (2121)      vsftpd на 127.0.0.1; вход локальной учётной записью GALDATIX_FTP_USER (galdatixftp)
#                        с паролем GALDATIX_FTP_PASSWORD, её файлы — в GALDATIX_FTP_DIR (корень FTP);
#                        эта же учётная запись годится как пользователь Маркета для проверки входа (PAM)
#   SMTP_PORT (2525)     SMTP на 127.0.0.1 без проверки подлинности; каждое письмо — файл в $GALDATIX_MAILDIR/new
_hosts_pids_stop() {
  for _f in "$GALDATIX_HOSTS_DATA"/*.pid; do
    [ -f "$_f" ] || continue
    kill "$(cat "$_f")" 2>/dev/null || true
    rm -f "$_f"
  done
}

_hosts_up() { (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

_hosts_wait() {
  for _i in $(seq 150); do
    _hosts_up "$1" && return 0
    sleep 0.2
  done
  echo "hosts.sh: порт $1 не отвечает" >&2
  return 1
}

export GALDATIX_HOSTS_DATA="${GALDATIX_HOSTS_DATA:-$HOME/.local/share/GaldaTix/hosts}"
export MYSQL_PORT="${MYSQL_PORT:-3306}" FTP_PORT="${FTP_PORT:-2121}" SMTP_PORT="${SMTP_PORT:-2525}"
export GALDATIX_MYSQL_USER="${GALDATIX_MYSQL_USER:-galdatix}" GALDATIX_MYSQL_DATABASE="${GALDATIX_MYSQL_DATABASE:-galdatix_test}"
export GALDATIX_FTP_USER="${GALDATIX_FTP_USER:-galdatixftp}"
export GALDATIX_FTP_DIR="$GALDATIX_HOSTS_DATA/ftp" GALDATIX_MAILDIR="$GALDATIX_HOSTS_DATA/Maildir"
mkdir -p "$GALDATIX_HOSTS_DATA"
chmod 755 "$GALDATIX_HOSTS_DATA"

if [ "${1:-}" = "stop" ]; then
  _hosts_pids_stop
  return 0 2>/dev/null || exit 0
fi

# пароли: свои для каждой папки данных, если не заданы
[ -f "$GALDATIX_HOSTS_DATA/passwords" ] || printf '%s\n%s\n' "$(head -c 12 /dev/urandom | base64 | tr -dc 'A-Za-z0-9')" \
  "$(head -c 12 /dev/urandom | base64 | tr -dc 'A-Za-z0-9')" > "$GALDATIX_HOSTS_DATA/passwords"
export GALDATIX_MYSQL_PASSWORD="${GALDATIX_MYSQL_PASSWORD:-$(sed -n 1p "$GALDATIX_HOSTS_DATA/passwords")}"
export GALDATIX_FTP_PASSWORD="${GALDATIX_FTP_PASSWORD:-$(sed -n 2p "$GALDATIX_HOSTS_DATA/passwords")}"

# MariaDB: старый режим MySQL (sql_mode без строгих проверок), utf8 = utf8mb4
if ! _hosts_up "$MYSQL_PORT"; then
  _my="$GALDATIX_HOSTS_DATA/mysql"
  [ -d "$_my" ] || mariadb-install-db --no-defaults --datadir="$_my" --user="$(id -un)" --skip-test-db \
    --auth-root-authentication-method=socket > "$GALDATIX_HOSTS_DATA/mysql-install.log" 2>&1
  nohup mariadbd --no-defaults --datadir="$_my" --user="$(id -un)" --bind-address=127.0.0.1 --port="$MYSQL_PORT" \
    --socket="$GALDATIX_HOSTS_DATA/mysql.sock" --pid-file="$GALDATIX_HOSTS_DATA/mysqld.pidfile" \
    --sql-mode=NO_ENGINE_SUBSTITUTION --old-mode= --character-set-server=utf8mb4 --skip-log-bin \
    --log-error="$GALDATIX_HOSTS_DATA/mysql.log" > /dev/null 2>&1 &
  echo $! > "$GALDATIX_HOSTS_DATA/mysql.pid"
  _hosts_wait "$MYSQL_PORT"
  mariadb --no-defaults -S "$GALDATIX_HOSTS_DATA/mysql.sock" -u root <<SQL
CREATE DATABASE IF NOT EXISTS \`$GALDATIX_MYSQL_DATABASE\`;
CREATE USER IF NOT EXISTS '$GALDATIX_MYSQL_USER'@'localhost' IDENTIFIED BY '$GALDATIX_MYSQL_PASSWORD';
CREATE USER IF NOT EXISTS '$GALDATIX_MYSQL_USER'@'127.0.0.1' IDENTIFIED BY '$GALDATIX_MYSQL_PASSWORD';
GRANT ALL PRIVILEGES ON \`galdatix%\`.* TO '$GALDATIX_MYSQL_USER'@'localhost';
GRANT ALL PRIVILEGES ON \`galdatix%\`.* TO '$GALDATIX_MYSQL_USER'@'127.0.0.1';
SQL
fi

# FTP: локальная учётная запись, корень FTP — её папка
if ! _hosts_up "$FTP_PORT"; then
  # учётная запись прошлого запуска получает папку этого
  if id -u "$GALDATIX_FTP_USER" > /dev/null 2>&1; then usermod --home "$GALDATIX_FTP_DIR" "$GALDATIX_FTP_USER"
  else useradd --system --no-create-home --home-dir "$GALDATIX_FTP_DIR" --shell /bin/sh "$GALDATIX_FTP_USER"; fi
  echo "$GALDATIX_FTP_USER:$GALDATIX_FTP_PASSWORD" | chpasswd
  mkdir -p "$GALDATIX_FTP_DIR" "$GALDATIX_HOSTS_DATA/vsftpd-empty"
  chown "$GALDATIX_FTP_USER" "$GALDATIX_FTP_DIR"
  # учётная запись должна пройти к корню FTP через все папки над ним (папка данных в /root закрыта)
  _d="$GALDATIX_FTP_DIR"; while _d="$(dirname "$_d")"; [ "$_d" != / ]; do find "$_d" -maxdepth 0 ! -perm -o+x -exec chmod o+x {} +; done
  cat > "$GALDATIX_HOSTS_DATA/vsftpd.conf" <<CONF
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=$FTP_PORT
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
local_root=$GALDATIX_FTP_DIR
chroot_local_user=YES
allow_writeable_chroot=YES
pasv_enable=YES
pasv_min_port=$((FTP_PORT + 100))
pasv_max_port=$((FTP_PORT + 199))
pam_service_name=vsftpd
secure_chroot_dir=$GALDATIX_HOSTS_DATA/vsftpd-empty
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
vsftpd_log_file=$GALDATIX_HOSTS_DATA/vsftpd.log
xferlog_enable=YES
CONF
  nohup vsftpd "$GALDATIX_HOSTS_DATA/vsftpd.conf" > "$GALDATIX_HOSTS_DATA/vsftpd.out" 2>&1 &
  echo $! > "$GALDATIX_HOSTS_DATA/vsftpd.pid"
  _hosts_wait "$FTP_PORT"
fi

# SMTP: принимает любые письма и кладёт их в Maildir
if ! _hosts_up "$SMTP_PORT"; then
  mkdir -p "$GALDATIX_MAILDIR/tmp" "$GALDATIX_MAILDIR/new" "$GALDATIX_MAILDIR/cur"
  nohup /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$GALDATIX_MAILDIR" \
    > "$GALDATIX_HOSTS_DATA/smtp.log" 2>&1 &
  echo $! > "$GALDATIX_HOSTS_DATA/smtp.pid"
  _hosts_wait "$SMTP_PORT"
fi
echo "MariaDB на порту $MYSQL_PORT, FTP на $FTP_PORT (папка $GALDATIX_FTP_DIR), SMTP на $SMTP_PORT (письма в $GALDATIX_MAILDIR/new)"
