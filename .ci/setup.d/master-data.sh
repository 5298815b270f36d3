# Master data imports: the servers FTPDownloadFiles and LDAPImport reach, all on
# 127.0.0.1 and each started only when its port is not yet open:
#   LDAP  slapd, port 3389, directory dc=example,dc=org (tests/data/master-data/servers/directory.ldif),
#         bind cn=admin,dc=example,dc=org / secret
#   FTP   vsftpd, port 2121 (passive 30130-30139), user ftp13 / ftp13pw, home /srv/master-data/ftp
#   SFTP  openssh-server, port 2222, the same user (sftp only, its home as /)
#   HTTP  python3 -m http.server, port 8413, serving /srv/master-data/ftp
# The files served are tests/data/master-data/servers/files. Sourced by .ci/run (which defines
# `need`); `bash .ci/setup.d/master-data.sh` from the repository root works as well.
(
  set -e
  root=$(cd "$(dirname "${BASH_SOURCE[0]}")/../.." && pwd)
  st=/tmp/master-data
  open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
  if type need >/dev/null 2>&1; then
    need slapd ldap-utils vsftpd openssh-server python3
  fi
  home=/srv/master-data/ftp
  mkdir -p "$home" "$st/ldap" /run/sshd /var/run/vsftpd/empty
  cp -r "$root/tests/data/master-data/servers/files/." "$home/"
  chmod -R go-w /srv/master-data
  id ftp13 >/dev/null 2>&1 || useradd -M -s /bin/sh ftp13
  usermod -d "$home" ftp13
  echo 'ftp13:ftp13pw' | chpasswd

  if ! open 3389; then
    cat > "$st/slapd.conf" <<EOF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
pidfile $st/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
database mdb
suffix "dc=example,dc=org"
rootdn "cn=admin,dc=example,dc=org"
rootpw secret
directory $st/ldap
EOF
    rm -f "$st"/ldap/*.mdb
    slapadd -q -f "$st/slapd.conf" -l "$root/tests/data/master-data/servers/directory.ldif"
    /usr/sbin/slapd -f "$st/slapd.conf" -h ldap://127.0.0.1:3389/
  fi

  if ! open 2121; then
    cat > "$st/vsftpd.conf" <<EOF
listen=YES
listen_address=127.0.0.1
listen_port=2121
background=YES
anonymous_enable=NO
local_enable=YES
write_enable=NO
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=30130
pasv_max_port=30139
secure_chroot_dir=/var/run/vsftpd/empty
pam_service_name=vsftpd
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
EOF
    /usr/sbin/vsftpd "$st/vsftpd.conf"
  fi

  if ! open 2222; then
    [ -f "$st/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$st/ssh_host_ed25519_key"
    cat > "$st/sshd_config" <<EOF
Port 2222
ListenAddress 127.0.0.1
HostKey $st/ssh_host_ed25519_key
PidFile $st/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM yes
Subsystem sftp internal-sftp
Match User ftp13
  ForceCommand internal-sftp
  ChrootDirectory %h
EOF
    /usr/sbin/sshd -f "$st/sshd_config"
  fi

  if ! open 8413; then
    setsid nohup python3 -m http.server 8413 --bind 127.0.0.1 --directory "$home" >"$st/http.log" 2>&1 < /dev/null &
    echo $! > "$st/http.pid"
  fi

  for port in 3389 2121 2222 8413; do
    for i in $(seq 50); do open $port && break; sleep 0.1; done
    open $port || { echo "master-data: server on port $port did not start" >&2; exit 1; }
  done
)
