#!/usr/bin/env bash
# Makes the cloud jobs run on this machine only (run as root; running it again changes nothing):
# - the portal host names point at 127.0.0.1 (hosts file);
# - nginx serves their HTTPS on 127.0.0.1:443 with a certificate made and trusted here (Debian and Mono stores)
#   and passes the requests to the portal stand-in (stubs/PortalApi), which the tests start on 127.0.0.1:5080;
# - openssh-server serves SFTP on 127.0.0.1:2222 to the user "cloud" (password "cloud-13"), shut in /srv/cloud,
#   which it sees as "/": the log files the tests make lie there, the list profiles (the user's to write) in Listes.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
HOSTS="portal.example portal-dev.example portal-prototype.example"
DIR=/etc/portal-standin

dpkg -s nginx-light openssh-server ca-certificates-mono >/dev/null 2>&1 ||
    apt-get install -y --no-install-recommends nginx-light openssh-server ca-certificates-mono

grep -q " portal.example" /etc/hosts || echo "127.0.0.1 $HOSTS" >>/etc/hosts

# The certificate is its own authority, trusted by Debian and, through cert-sync, by Mono.
mkdir -p "$DIR"
if [ ! -f "$DIR/portal.crt" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=portal.example" \
        -addext "subjectAltName=DNS:portal.example,DNS:portal-dev.example,DNS:portal-prototype.example" \
        -addext "basicConstraints=critical,CA:TRUE" \
        -keyout "$DIR/portal.key" -out "$DIR/portal.crt"
    cp "$DIR/portal.crt" /usr/local/share/ca-certificates/portal-standin.crt
    update-ca-certificates
fi

cat >"$DIR/nginx.conf" <<EOF
pid /run/nginx-portal-standin.pid;
error_log /var/log/nginx/portal-standin.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:443 ssl;
        server_name $HOSTS;
        ssl_certificate $DIR/portal.crt;
        ssl_certificate_key $DIR/portal.key;
        location / {
            proxy_pass http://127.0.0.1:5080;
        }
    }
}
EOF
if [ -f /run/nginx-portal-standin.pid ] && kill -0 "$(cat /run/nginx-portal-standin.pid)" 2>/dev/null; then
    nginx -c "$DIR/nginx.conf" -s reload
else
    nginx -c "$DIR/nginx.conf"
fi

id cloud >/dev/null 2>&1 || useradd -M -d / -s /usr/sbin/nologin cloud
echo "cloud:cloud-13" | chpasswd
mkdir -p /srv/cloud/Listes
chown root:root /srv/cloud
chmod 755 /srv/cloud
chown cloud:cloud /srv/cloud/Listes

cat >"$DIR/sshd_config" <<EOF
ListenAddress 127.0.0.1
Port 2222
HostKey $DIR/ssh_host_ed25519_key
PidFile /run/sshd-portal-standin.pid
AllowUsers cloud
ChrootDirectory /srv/cloud
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
Subsystem sftp internal-sftp
ForceCommand internal-sftp
EOF
[ -f "$DIR/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N "" -f "$DIR/ssh_host_ed25519_key"
mkdir -p /run/sshd
if [ -f /run/sshd-portal-standin.pid ] && kill -0 "$(cat /run/sshd-portal-standin.pid)" 2>/dev/null; then
    kill -HUP "$(cat /run/sshd-portal-standin.pid)"
else
    /usr/sbin/sshd -f "$DIR/sshd_config"
fi
