#!/usr/bin/env bash
# Устанавливает пакеты Debian, нужные для сборки, тестов и запуска программ GaldaTix.
# Можно запускать повторно: ставится только то, чего нет.
set -euo pipefail
packages=(mono-complete xvfb xauth gss-ntlmssp mariadb-server vsftpd python3-aiosmtpd)
missing=()
for p in "${packages[@]}"; do
  dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p")
done
if [ ${#missing[@]} -gt 0 ]; then
  SUDO=""; [ "$(id -u)" -eq 0 ] || SUDO="sudo"
  $SUDO apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq "${missing[@]}"
fi
