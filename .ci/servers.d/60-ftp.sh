#!/usr/bin/env bash
# FTP server for the BRIRERA image tasks (BRIRERA): Debian's vsftpd on 127.0.0.1:21 with the local
# user and image folder that App.config names (ESBFTPServer, BRIRERAUsername/Password, ESBFTPPath).
# May be run again: what already runs is left alone.
set -euo pipefail
user=brirera password=brirera-ftp home=/var/tmp/backend/ftp/brirera conf=/etc/vsftpd-backend.conf

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/21 && head -c 3 <&3 && echo QUIT >&3' 2>/dev/null | grep -q 220; }
if answers; then echo "ftp: already answering on 127.0.0.1:21"; exit 0; fi

command -v vsftpd >/dev/null || apt-get install -y -qq vsftpd >/dev/null
id "$user" >/dev/null 2>&1 || useradd -d "$home" -s /bin/sh "$user"
echo "$user:$password" | chpasswd
mkdir -p "$home/images" "$home/test-images" /var/run/vsftpd/empty
chown -R "$user:$user" "$home"

cat > "$conf" <<CONF
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=21
background=YES
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
chroot_local_user=YES
allow_writeable_chroot=YES
secure_chroot_dir=/var/run/vsftpd/empty
pam_service_name=vsftpd
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
connect_from_port_20=NO
pasv_enable=YES
pasv_min_port=40000
pasv_max_port=40100
xferlog_enable=YES
vsftpd_log_file=/var/log/vsftpd-backend.log
CONF

vsftpd "$conf"
for _ in $(seq 1 30); do answers && { echo "ftp: vsftpd answering on 127.0.0.1:21"; exit 0; }; sleep 1; done
echo "ftp: vsftpd did not answer on 127.0.0.1:21" >&2; exit 1
