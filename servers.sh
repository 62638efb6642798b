#!/bin/sh
# Installs when missing, and starts on loopback, what src/Settings.xml points at: Mono, MariaDB in place of
# SQL Server (sql_mode=MSSQL, database and user splio, schema.sql), OpenSSH's internal-sftp in place of
# Splio's SFTP server (port 2222, account splio) and vsftpd in place of the PrestaShop FTP server (port 2121,
# account presta). Run as root.
set -e
cd "$(dirname "$0")"
command -v mono >/dev/null && [ -x /usr/sbin/mariadbd ] && [ -x /usr/sbin/sshd ] && [ -x /usr/sbin/vsftpd ] || {
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete mariadb-server openssh-server vsftpd
}

printf '[mysqld]\nsql_mode=MSSQL\nbind-address=127.0.0.1\nport=3306\n' > /etc/mysql/mariadb.conf.d/99-splio.cnf
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb -e "SET GLOBAL sql_mode='MSSQL'; CREATE DATABASE IF NOT EXISTS splio;
  CREATE USER IF NOT EXISTS 'splio'@'127.0.0.1' IDENTIFIED BY 'splio'; GRANT ALL ON splio.* TO 'splio'@'127.0.0.1';"
mariadb splio < src/schema.sql

for u in splio presta; do
  id $u >/dev/null 2>&1 || useradd -m -s /bin/sh $u
  echo "$u:$u" | chpasswd
done
mkdir -p /srv/splio/upload /srv/splio/reports /srv/presta/download /run/sshd /var/run/vsftpd/empty
chown -R splio /srv/splio
chown -R presta /srv/presta

ssh-keygen -A >/dev/null
awk '{print "[127.0.0.1]:2222", $1, $2}' /etc/ssh/ssh_host_*_key.pub > /etc/ssh/splio_known_hosts
cat > /etc/ssh/sshd_splio_config <<CONF
Port 2222
ListenAddress 127.0.0.1
PasswordAuthentication yes
UsePAM no
Subsystem sftp internal-sftp
PidFile /run/sshd-splio.pid
CONF
[ -f /run/sshd-splio.pid ] && kill -0 "$(cat /run/sshd-splio.pid)" 2>/dev/null || /usr/sbin/sshd -f /etc/ssh/sshd_splio_config

cat > /etc/vsftpd-splio.conf <<CONF
listen=YES
listen_address=127.0.0.1
listen_port=2121
local_enable=YES
write_enable=YES
pam_service_name=vsftpd
secure_chroot_dir=/var/run/vsftpd/empty
pasv_min_port=40000
pasv_max_port=40100
seccomp_sandbox=NO
background=YES
CONF
pgrep -f vsftpd-splio.conf >/dev/null || /usr/sbin/vsftpd /etc/vsftpd-splio.conf
