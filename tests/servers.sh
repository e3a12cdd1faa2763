#!/usr/bin/env bash
# Installs what a clean machine lacks and starts, on loopback only, Xvfb, the FTP server (pyftpdlib),
# sshd with a config of its own and the SQL Server stand-in of stubs/SqlServer. Source it: it
# exports the values of servers.env.
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
source "$here/servers.env"
if ! command -v mono >/dev/null || ! command -v Xvfb >/dev/null || ! [ -x /usr/sbin/sshd ] || ! /usr/bin/python3 -c 'import pyftpdlib' 2>/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil xvfb openssh-server python3-pyftpdlib >/dev/null
fi
# A socket and lock file left by an Xvfb that has ended (a stopped session) are removed first.
xlock="/tmp/.X${DISPLAY#:}-lock"
xpid=$(tr -d ' ' 2>/dev/null <"$xlock" || true)
if ! ps -o stat=,comm= -p "${xpid:-1}" | grep -q '^[^Z].* Xvfb$'; then
  rm -f "$xlock" "/tmp/.X11-unix/X${DISPLAY#:}"
  Xvfb "$DISPLAY" -nolisten tcp >/dev/null 2>&1 &
fi

mkdir -p "$FTP_ROOT"
pgrep -f "pyftpdlib -i 127.0.0.1 -p $FTP_PORT" >/dev/null ||
  { /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$FTP_PORT" -u "$TEST_USER" -P "$TEST_PASSWORD" -d "$FTP_ROOT" -w >/tmp/libras-ftp.log 2>&1 & }

id "$TEST_USER" >/dev/null 2>&1 || useradd -m -s /bin/bash "$TEST_USER"
echo "$TEST_USER:$TEST_PASSWORD" | chpasswd
install -d -o "$TEST_USER" "$SFTP_DIR"
sshdir=/tmp/libras-sshd
mkdir -p "$sshdir" /run/sshd
[ -f "$sshdir/host_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$sshdir/host_key"
cat >"$sshdir/sshd_config" <<CONF
ListenAddress 127.0.0.1
Port $SSH_PORT
HostKey $sshdir/host_key
PidFile $sshdir/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
Subsystem sftp internal-sftp
CONF
pgrep -f "sshd -f $sshdir/sshd_config" >/dev/null || /usr/sbin/sshd -f "$sshdir/sshd_config"

sqlserver="$here/../stubs/SqlServer"
dotnet build "$sqlserver" -v q -nologo >/dev/null
pgrep -f "SqlServer.exe $SQL_PORT" >/dev/null || { mono "$sqlserver/bin/Debug/net48/SqlServer.exe" "$SQL_PORT" >/tmp/libras-sql.log 2>&1 & }

for port in "$FTP_PORT" "$SSH_PORT" "$SQL_PORT"; do
  for _ in $(seq 50); do (echo >"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
done
for _ in $(seq 50); do [ -e "/tmp/.X11-unix/X${DISPLAY#:}" ] && break; sleep 0.2; done
