#!/usr/bin/env bash
# Starts the stand-ins that the tests and the example use, all on 127.0.0.1:
# - PostgreSQL (Debian's) with the database shopdb, loaded anew from schema.sql;
# - the TDS stand-in for SQL Server (TdsServer) on port 14330, in front of that database;
# - an SFTP server (Debian's openssh-server) on port 2222, user sagesftp, SFTP only, with the
#   upload folders under /home/sagesftp/upload and its host key in /run/interfacesage/known_hosts.
# The ports, users and passwords here are the ones that the .config files of tests/ and examples/
# name. Run as root; run it again to start anew.
set -e
here=$(cd "$(dirname "$0")" && pwd)
run=/run/interfacesage
mkdir -p "$run" /run/sshd

# PostgreSQL
pkill -f TdsServer.dll || true
read -r pgver pgcluster _ < <(pg_lsclusters -h | head -n 1)
pg_ctlcluster "$pgver" "$pgcluster" start 2>/dev/null || true
until su postgres -c "pg_isready -q"; do sleep 1; done
su postgres -c "psql -qc \"DROP DATABASE IF EXISTS shopdb WITH (FORCE)\"" 2>/dev/null
su postgres -c "psql -qc \"DROP ROLE IF EXISTS sage\"" 2>/dev/null
su postgres -c "psql -qc \"CREATE ROLE sage LOGIN PASSWORD 'sage'\""
su postgres -c "psql -qc \"CREATE DATABASE shopdb OWNER sage\""
PGPASSWORD=sage psql -h 127.0.0.1 -U sage -d shopdb -q -f "$here/schema.sql" 2>&1 | grep -v NOTICE || true

# TDS stand-in
dotnet build "$here/TdsServer/TdsServer.vbproj" -nologo -v q >/dev/null
nohup dotnet "$here/TdsServer/bin/Debug/net10.0/TdsServer.dll" 14330 \
    "Host=127.0.0.1;Database=shopdb;Username=sage;Password=sage" > "$run/tdsserver.log" 2>&1 &

# SFTP server
id sagesftp >/dev/null 2>&1 || useradd -m -s /usr/sbin/nologin sagesftp
echo 'sagesftp:sagesftp' | chpasswd
mkdir -p /home/sagesftp/upload/Ventes /home/sagesftp/upload/Cogs /home/sagesftp/upload/Pmp
chown -R sagesftp: /home/sagesftp/upload
[ -f "$run/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$run/ssh_host_ed25519_key"
echo "[127.0.0.1]:2222 $(cut -d' ' -f1,2 "$run/ssh_host_ed25519_key.pub")" > "$run/known_hosts"
cat > "$run/sshd_config" <<CONF
ListenAddress 127.0.0.1
Port 2222
HostKey $run/ssh_host_ed25519_key
PidFile $run/sshd.pid
UsePAM no
PasswordAuthentication yes
KbdInteractiveAuthentication no
AllowUsers sagesftp
Subsystem sftp internal-sftp
ForceCommand internal-sftp
CONF
[ -f "$run/sshd.pid" ] && kill "$(cat "$run/sshd.pid")" 2>/dev/null && sleep 1
/usr/sbin/sshd -f "$run/sshd_config"

for port in 14330 2222; do
    for _ in $(seq 60); do (echo >/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 1; done
done
echo "stand-ins started: TDS on 127.0.0.1:14330, SFTP on 127.0.0.1:2222"
