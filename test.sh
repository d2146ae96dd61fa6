#!/usr/bin/env bash
# Installs what is missing, starts the test servers on 127.0.0.1 (MariaDB for ODBC, vsftpd, an
# SMTP server), builds the stand-ins in stubs/, runs the tests, and stops the servers by PID.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)

PKGS="locales mono-devel libgdiplus unixodbc odbc-mariadb mariadb-server zip unzip gcc openssl vsftpd python3-aiosmtpd"
MISSING=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || MISSING="$MISSING $p"; done
if [ -n "$MISSING" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $MISSING >/dev/null
fi

# The it_IT.UTF-8 locale: without it Mono's default encoding is US-ASCII and accents are lost
if ! locale -a 2>/dev/null | grep -qi '^it_IT\.utf-\?8$'; then
  grep -q '^it_IT.UTF-8 UTF-8' /etc/locale.gen || echo 'it_IT.UTF-8 UTF-8' >> /etc/locale.gen
  locale-gen >/dev/null
fi

WORK=$(mktemp -d /tmp/ellanix.XXXXXX)
chmod 755 "$WORK"
PIDS=()
cleanup() {
  for pid in "${PIDS[@]}"; do kill "$pid" 2>/dev/null || true; done
  for pid in "${PIDS[@]}"; do wait "$pid" 2>/dev/null || true; done
  if id ellanixftp >/dev/null 2>&1; then userdel ellanixftp 2>/dev/null || true; fi
  rm -rf "$WORK"
}
trap cleanup EXIT
freeport() { /usr/bin/python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1",0)); print(s.getsockname()[1])'; }

# MariaDB, reached by the tests through the library's ODBC provider
DBPORT=$(freeport)
mkdir -p "$WORK/db"
cat > "$WORK/my.cnf" <<CNF
[mariadbd]
user=root
datadir=$WORK/db
socket=$WORK/mysql.sock
port=$DBPORT
bind-address=127.0.0.1
pid-file=$WORK/mysql.pid
sql_mode=MSSQL
lower_case_table_names=1
skip-log-bin
CNF
mariadb-install-db --defaults-file="$WORK/my.cnf" --auth-root-authentication-method=normal >"$WORK/db-install.log" 2>&1
mariadbd --defaults-file="$WORK/my.cnf" >"$WORK/db.log" 2>&1 &
PIDS+=($!)
for i in $(seq 1 60); do [ -S "$WORK/mysql.sock" ] && break; sleep 0.5; done
mariadb --socket="$WORK/mysql.sock" -uroot <<SQL
CREATE DATABASE ellanix;
CREATE USER 'ellanix'@'127.0.0.1' IDENTIFIED BY 'ellanix';
GRANT ALL ON ellanix.* TO 'ellanix'@'127.0.0.1';
SQL
export ELLANIX_ODBC="DRIVER={MariaDB Unicode};SERVER=127.0.0.1;PORT=$DBPORT;DATABASE=ellanix;UID=ellanix;PWD=ellanix;OPTION=67108864"

# SMTP server: every message received lands as a file in a Maildir
SMTPPORT=$(freeport)
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTPPORT" -c aiosmtpd.handlers.Mailbox "$WORK/maildir" >"$WORK/smtp.log" 2>&1 &
PIDS+=($!)
export ELLANIX_SMTP_PORT=$SMTPPORT ELLANIX_MAILDIR="$WORK/maildir"

# FTP server: vsftpd with a local test user, passive ports on loopback
FTPPORT=$(freeport)
mkdir -p "$WORK/ftp" "$WORK/empty"
id ellanixftp >/dev/null 2>&1 || useradd -d "$WORK/ftp" -s /bin/bash ellanixftp
echo "ellanixftp:ellanixftp" | chpasswd
chown ellanixftp "$WORK/ftp"
cat > "$WORK/vsftpd.conf" <<CNF
listen=YES
listen_address=127.0.0.1
listen_port=$FTPPORT
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=$((FTPPORT+1))
pasv_max_port=$((FTPPORT+20))
seccomp_sandbox=NO
secure_chroot_dir=$WORK/empty
pam_service_name=vsftpd
check_shell=NO
CNF
vsftpd "$WORK/vsftpd.conf" >"$WORK/ftp.log" 2>&1 &
PIDS+=($!)
export ELLANIX_FTP_PORT=$FTPPORT ELLANIX_FTP_USER=ellanixftp ELLANIX_FTP_PASSWORD=ellanixftp

# Stand-ins: the kernel32 profile API (BINI) and rar (BZip)
gcc -shared -fPIC -O2 -o "$WORK/libkernel32ini.so" stubs/kernel32/kernel32.c
export LD_LIBRARY_PATH="$WORK${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export ELLANIX_RAR="$ROOT/stubs/rar/rar"

# Windows event log (BLogTracer) through Mono's local event log
export MONO_EVENTLOG_TYPE="local:$WORK/eventlog"
# Mono sets the process's C locale from LANG; with an Italian LC_NUMERIC the MariaDB ODBC driver
# sends decimal parameters with a comma ("10,50"), which the server cuts to 10. A Windows program
# keeps the C runtime's "C" numbers, so LC_NUMERIC=C; the .NET culture stays it-IT.
export LANG=it_IT.UTF-8 LC_NUMERIC=C DOTNET_CLI_UI_LANGUAGE=en MONO_IOMAP=all
export ELLANIX_WORK="$WORK"

dotnet test tests/EllaNix.Tests "$@"
