#!/usr/bin/env bash
# Installs (apt) and starts, on 127.0.0.1 only, the services the tests use, and writes
# <repo root>/.services/settings.env plus the key and certificate files beside it.
# Idempotent: run as root; a second run only checks that everything is up.
#   PostgreSQL 15 on 5432 (SSL), MariaDB on 3306 (SSL), OpenSSH server on 2222 (own config),
#   the SQL Server stand-in on 1433 (if stubs/SqlServer exists).
# Machine-wide state (test CA, keys, passwords) lives in /var/lib/dornetor-test; each clone's
# .services/ gets copies, so any clone on the same machine sees the same credentials.
set -euo pipefail

REPO="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
OUT="$REPO/.services"
STATE=/var/lib/dornetor-test
PGVER=15
PGETC="/etc/postgresql/$PGVER/main"
MYETC=/etc/mysql/dornetor
SSHETC="$STATE/sshd"
SSH_PID=/run/dornetor-sshd.pid
SQLS_PID="$STATE/sqlserver.pid"

[ "$(id -u)" -eq 0 ] || { echo "services.sh: run as root" >&2; exit 1; }
mkdir -p "$OUT" "$STATE"
chmod 700 "$STATE"

fail() { echo "services.sh: $*" >&2; exit 1; }
port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_port() { # port seconds
  local i
  for ((i = 0; i < $2 * 4; i++)); do port_open "$1" && return 0; sleep 0.25; done
  return 1
}
# put_file SRC DST MODE OWNER: copy when different; returns 0 when it changed something
put_file() {
  if [ -f "$2" ] && cmp -s "$1" "$2"; then
    chown "$4" "$2"; chmod "$3" "$2"; return 1
  fi
  install -m "$3" -o "${4%%:*}" -g "${4##*:}" "$1" "$2"
}
# put_text DST MODE OWNER (text on stdin)
put_text() {
  local tmp rc=0
  tmp="$(mktemp)"
  cat >"$tmp"
  put_file "$tmp" "$1" "$2" "$3" || rc=$?
  rm -f "$tmp"
  return $rc
}

# ---------------------------------------------------------------- packages
need=()
for p in postgresql mariadb-server mariadb-client openssh-server openssl; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q 'install ok installed' || need+=("$p")
done
command -v node >/dev/null 2>&1 || need+=(nodejs)
if [ ${#need[@]} -gt 0 ]; then
  # keep apt's maintainer scripts from starting the services: this script starts them itself
  made_policy=0
  if [ ! -e /usr/sbin/policy-rc.d ]; then
    printf '#!/bin/sh\nexit 101\n' >/usr/sbin/policy-rc.d; chmod 755 /usr/sbin/policy-rc.d; made_policy=1
  fi
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq >/dev/null
  apt-get install -y -qq --no-install-recommends "${need[@]}" >"$STATE/apt.log" 2>&1 \
    || { tail -20 "$STATE/apt.log" >&2; [ $made_policy = 1 ] && rm -f /usr/sbin/policy-rc.d; fail "apt-get install failed"; }
  [ $made_policy = 1 ] && rm -f /usr/sbin/policy-rc.d
  echo "packages: installed ${need[*]}"
fi
command -v node >/dev/null 2>&1 || fail "node not on PATH"

# ---------------------------------------------------------------- secrets
if [ ! -f "$STATE/secrets.env" ]; then
  {
    echo "PG_PASSWORD=pg$(openssl rand -hex 12)"
    echo "MYSQL_PASSWORD=my$(openssl rand -hex 12)"
    echo "SSH_PASSWORD=ssh$(openssl rand -hex 12)"
    echo "SSH_KEY_PASSPHRASE=key$(openssl rand -hex 12)"
  } >"$STATE/secrets.env"
  chmod 600 "$STATE/secrets.env"
fi
# shellcheck disable=SC1091
. "$STATE/secrets.env"

# ---------------------------------------------------------------- test CA and certificates
tmpd="$(mktemp -d)"
trap 'rm -rf "$tmpd"' EXIT
make_ca() { # name CN
  [ -f "$STATE/$1.pem" ] && return 0
  openssl genrsa -traditional -out "$STATE/$1.key" 2048 2>/dev/null
  openssl req -x509 -new -key "$STATE/$1.key" -out "$STATE/$1.pem" -days 3650 -subj "/CN=$2" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign"
  chmod 600 "$STATE/$1.key"
}
make_cert() { # name CN extensions
  [ -f "$STATE/$1.crt" ] && [ -f "$STATE/$1.key" ] && return 0
  openssl genrsa -traditional -out "$STATE/$1.key" 2048 2>/dev/null
  chmod 600 "$STATE/$1.key"
  openssl req -new -key "$STATE/$1.key" -out "$tmpd/$1.csr" -subj "/CN=$2"
  printf '%s\n' "$3" >"$tmpd/$1.ext"
  openssl x509 -req -in "$tmpd/$1.csr" -CA "$STATE/ca.pem" -CAkey "$STATE/ca.key" \
    -set_serial "0x$(openssl rand -hex 8)" -days 3650 -extfile "$tmpd/$1.ext" -out "$STATE/$1.crt" 2>/dev/null
}
make_ca ca "Dornetor Test CA"
make_ca other-ca "Dornetor Other CA"
make_cert server localhost "basicConstraints=CA:FALSE
keyUsage=critical,digitalSignature,keyEncipherment
extendedKeyUsage=serverAuth
subjectAltName=DNS:localhost,IP:127.0.0.1"
make_cert client dornetor "basicConstraints=CA:FALSE
keyUsage=critical,digitalSignature,keyEncipherment
extendedKeyUsage=clientAuth"

# SSH client keys (RSA, PEM form; the passphrase one is AES-128-CBC PEM)
[ -f "$STATE/ssh_key" ] || ssh-keygen -q -m PEM -t rsa -b 2048 -N "" -C dornetor-test -f "$STATE/ssh_key"
[ -f "$STATE/ssh_key_pass" ] || ssh-keygen -q -m PEM -t rsa -b 2048 -N "$SSH_KEY_PASSPHRASE" -C dornetor-test-pass -f "$STATE/ssh_key_pass"

# ---------------------------------------------------------------- files in this clone
for f in ca.pem:pg-ca.pem other-ca.pem:other-ca.pem client.crt:client.crt client.key:client.key \
         ssh_key:ssh_key ssh_key_pass:ssh_key_pass; do
  put_file "$STATE/${f%%:*}" "$OUT/${f##*:}" 600 root:root || true
done
put_text "$OUT/settings.env" 600 root:root <<EOF || true
PG_HOST=127.0.0.1
PG_PORT=5432
PG_USER=dornetor
PG_PASSWORD=$PG_PASSWORD
PG_DATABASE=dornetor_test
PG_CA=$OUT/pg-ca.pem
OTHER_CA=$OUT/other-ca.pem
CLIENT_CERT=$OUT/client.crt
CLIENT_KEY=$OUT/client.key
MYSQL_HOST=127.0.0.1
MYSQL_PORT=3306
MYSQL_USER=dornetor
MYSQL_PASSWORD=$MYSQL_PASSWORD
MYSQL_DATABASE=dornetor_test
SSH_HOST=127.0.0.1
SSH_PORT=2222
SSH_USER=dornetor
SSH_PASSWORD=$SSH_PASSWORD
SSH_KEY=$OUT/ssh_key
SSH_KEY_PASS=$OUT/ssh_key_pass
SSH_KEY_PASSPHRASE=$SSH_KEY_PASSPHRASE
SQLSERVER_HOST=127.0.0.1
SQLSERVER_PORT=1433
EOF

# ---------------------------------------------------------------- PostgreSQL
pg_conf_changed=0
[ -d "$PGETC" ] || pg_createcluster "$PGVER" main >/dev/null
put_file "$STATE/server.crt" "$PGETC/dornetor-server.crt" 600 postgres:postgres && pg_conf_changed=1
put_file "$STATE/server.key" "$PGETC/dornetor-server.key" 600 postgres:postgres && pg_conf_changed=1
put_file "$STATE/ca.pem" "$PGETC/dornetor-ca.pem" 600 postgres:postgres && pg_conf_changed=1
put_text "$PGETC/conf.d/dornetor.conf" 644 postgres:postgres <<EOF && pg_conf_changed=1
# written by scripts/services.sh
listen_addresses = '127.0.0.1'
port = 5432
password_encryption = 'scram-sha-256'
ssl = on
ssl_cert_file = '$PGETC/dornetor-server.crt'
ssl_key_file = '$PGETC/dornetor-server.key'
ssl_ca_file = '$PGETC/dornetor-ca.pem'
max_connections = 200
EOF
grep -Eq '^host[[:space:]]+all[[:space:]]+all[[:space:]]+127\.0\.0\.1/32[[:space:]]+scram-sha-256' "$PGETC/pg_hba.conf" \
  || { echo "host all all 127.0.0.1/32 scram-sha-256" >>"$PGETC/pg_hba.conf"; pg_conf_changed=1; }
if pg_ctlcluster "$PGVER" main status >/dev/null 2>&1; then
  if [ $pg_conf_changed = 1 ]; then pg_ctlcluster "$PGVER" main restart >/dev/null || fail "PostgreSQL restart failed"; pg_note=restarted; else pg_note=running; fi
else
  pg_ctlcluster "$PGVER" main start >/dev/null || fail "PostgreSQL start failed (see /var/log/postgresql)"; pg_note=started
fi
wait_port 5432 30 || fail "PostgreSQL does not answer on 127.0.0.1:5432"
pgsu() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 -At "$@"; }
pgsu -d postgres -c "DO \$\$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'dornetor') THEN CREATE ROLE dornetor; END IF; END\$\$;" \
  -c "ALTER ROLE dornetor WITH SUPERUSER LOGIN PASSWORD '$PG_PASSWORD';" >/dev/null
[ "$(pgsu -d postgres -c "SELECT 1 FROM pg_database WHERE datname = 'dornetor_test'")" = 1 ] \
  || runuser -u postgres -- createdb -O dornetor dornetor_test
catalog="$REPO/stubs/Devart/oracle-catalog.sql"
if [ -f "$catalog" ]; then
  for db in $(PGPASSWORD="$PG_PASSWORD" psql -X -At -h 127.0.0.1 -U dornetor -d postgres -c "SELECT datname FROM pg_database WHERE NOT datistemplate"); do
    PGPASSWORD="$PG_PASSWORD" psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U dornetor -d "$db" -f "$catalog" >/dev/null 2>"$STATE/catalog.log" \
      || { cat "$STATE/catalog.log" >&2; fail "oracle-catalog.sql failed on $db"; }
  done
  pg_note="$pg_note, oracle catalogue applied"
fi
echo "postgresql: $pg_note on 127.0.0.1:5432 (ssl on)"

# ---------------------------------------------------------------- MariaDB
my_conf_changed=0
install -d -m 755 -o mysql -g mysql "$MYETC"
put_file "$STATE/server.crt" "$MYETC/server.crt" 600 mysql:mysql && my_conf_changed=1
put_file "$STATE/server.key" "$MYETC/server.key" 600 mysql:mysql && my_conf_changed=1
put_file "$STATE/ca.pem" "$MYETC/ca.pem" 600 mysql:mysql && my_conf_changed=1
put_text /etc/mysql/mariadb.conf.d/99-dornetor.cnf 644 root:root <<EOF && my_conf_changed=1
# written by scripts/services.sh
[mysqld]
bind-address = 127.0.0.1
port = 3306
ssl-ca = $MYETC/ca.pem
ssl-cert = $MYETC/server.crt
ssl-key = $MYETC/server.key
max_connections = 300
EOF
my_ping() { mariadb-admin --protocol=socket -uroot ping >/dev/null 2>&1; }
my_ctl() { # start|stop
  if [ -x /etc/init.d/mariadb ]; then
    /etc/init.d/mariadb "$1" >"$STATE/mariadb-$1.log" 2>&1
  elif [ "$1" = start ]; then
    install -d -m 755 -o mysql -g mysql /run/mysqld
    (nohup setsid mysqld_safe >"$STATE/mariadb-start.log" 2>&1 &)
  else
    mariadb-admin --protocol=socket -uroot shutdown >/dev/null 2>&1
  fi
}
if my_ping && port_open 3306; then
  if [ $my_conf_changed = 1 ]; then my_ctl stop || true; my_note=restarted; else my_note=running; fi
else
  my_note=started
fi
if [ "$my_note" != running ]; then
  my_ctl start || true
  for ((i = 0; i < 120; i++)); do my_ping && port_open 3306 && break; sleep 0.25; done
  my_ping && port_open 3306 || { cat "$STATE/mariadb-start.log" >&2 || true; fail "MariaDB does not answer on 127.0.0.1:3306"; }
fi
mariadb --protocol=socket -uroot <<EOF || fail "MariaDB user setup failed"
CREATE USER IF NOT EXISTS 'dornetor'@'%' IDENTIFIED VIA mysql_native_password USING PASSWORD('$MYSQL_PASSWORD');
CREATE USER IF NOT EXISTS 'dornetor'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('$MYSQL_PASSWORD');
ALTER USER 'dornetor'@'%' IDENTIFIED VIA mysql_native_password USING PASSWORD('$MYSQL_PASSWORD');
ALTER USER 'dornetor'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('$MYSQL_PASSWORD');
GRANT ALL PRIVILEGES ON *.* TO 'dornetor'@'%' WITH GRANT OPTION;
GRANT ALL PRIVILEGES ON *.* TO 'dornetor'@'localhost' WITH GRANT OPTION;
CREATE DATABASE IF NOT EXISTS dornetor_test;
FLUSH PRIVILEGES;
EOF
[ "$(mariadb --protocol=socket -uroot -N -e "SHOW VARIABLES LIKE 'have_ssl'" | awk '{print $2}')" = YES ] \
  || fail "MariaDB runs without SSL"
echo "mariadb: $my_note on 127.0.0.1:3306 (ssl on)"

# ---------------------------------------------------------------- OpenSSH server (own config)
ssh_conf_changed=0
id dornetor >/dev/null 2>&1 || useradd -m -s /bin/bash dornetor
# a real shadow password (UsePAM no checks it directly)
echo "dornetor:$SSH_PASSWORD" | chpasswd
home="$(getent passwd dornetor | cut -d: -f6)"
install -d -m 700 -o dornetor -g dornetor "$home/.ssh"
cat "$STATE/ssh_key.pub" "$STATE/ssh_key_pass.pub" | put_text "$home/.ssh/authorized_keys" 600 dornetor:dornetor || true
install -d -m 700 "$SSHETC"
for t in rsa ecdsa ed25519; do
  [ -f "$SSHETC/ssh_host_${t}_key" ] || ssh-keygen -q -t "$t" -N "" -f "$SSHETC/ssh_host_${t}_key"
done
put_text "$SSHETC/sshd_config" 600 root:root <<EOF && ssh_conf_changed=1
# written by scripts/services.sh: the test SSH server (does not use /etc/ssh/sshd_config)
Port 2222
ListenAddress 127.0.0.1
HostKey $SSHETC/ssh_host_rsa_key
HostKey $SSHETC/ssh_host_ecdsa_key
HostKey $SSHETC/ssh_host_ed25519_key
PidFile $SSH_PID
AllowUsers dornetor
PermitRootLogin no
PasswordAuthentication yes
PubkeyAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
AuthorizedKeysFile .ssh/authorized_keys
AllowTcpForwarding yes
PermitOpen any
MaxStartups 100
MaxSessions 100
Subsystem sftp internal-sftp
EOF
install -d -m 755 /run/sshd
/usr/sbin/sshd -t -f "$SSHETC/sshd_config" || fail "sshd config test failed"
ssh_running() { [ -f "$SSH_PID" ] && kill -0 "$(cat "$SSH_PID")" 2>/dev/null && port_open 2222; }
if ssh_running; then
  if [ $ssh_conf_changed = 1 ]; then
    kill "$(cat "$SSH_PID")"; for ((i = 0; i < 40; i++)); do port_open 2222 || break; sleep 0.25; done
    ssh_note=restarted
  else ssh_note=running; fi
else
  ssh_note=started
fi
if [ "$ssh_note" != running ]; then
  /usr/sbin/sshd -f "$SSHETC/sshd_config" -E "$STATE/sshd.log" || fail "sshd start failed"
  wait_port 2222 15 || fail "sshd does not answer on 127.0.0.1:2222"
fi
echo "openssh: $ssh_note on 127.0.0.1:2222 (user dornetor: password and 2 keys)"

# ---------------------------------------------------------------- SQL Server stand-in
proj="$REPO/stubs/SqlServer/SqlServerStandIn.csproj"
if [ -f "$proj" ]; then
  src_hash="$(cd "$REPO/stubs/SqlServer" && find . \( -name bin -o -name obj \) -prune -o -type f -print0 \
    | sort -z | xargs -0 sha256sum | sha256sum | cut -c1-64)"
  ours=0
  [ -f "$SQLS_PID" ] && kill -0 "$(cat "$SQLS_PID")" 2>/dev/null && ours=1
  if port_open 1433 && { [ $ours = 0 ] || [ "$(cat "$STATE/sqlserver.hash" 2>/dev/null)" = "$src_hash" ]; }; then
    sq_note=running
  else
    if [ $ours = 1 ]; then
      kill "$(cat "$SQLS_PID")"; for ((i = 0; i < 40; i++)); do port_open 1433 || break; sleep 0.25; done
    fi
    dotnet build "$proj" -c Release -o "$OUT/sqlserver-bin" -nologo -v q >"$OUT/sqlserver-build.log" 2>&1 \
      || { tail -30 "$OUT/sqlserver-build.log" >&2; fail "SQL Server stand-in build failed"; }
    nohup setsid dotnet "$OUT/sqlserver-bin/SqlServerStandIn.dll" --port 1433 --pg-host 127.0.0.1 --pg-port 5432 \
      >"$OUT/sqlserver.log" 2>&1 </dev/null &
    echo $! >"$SQLS_PID"
    wait_port 1433 30 || { tail -20 "$OUT/sqlserver.log" >&2; fail "SQL Server stand-in does not answer on 127.0.0.1:1433"; }
    echo "$src_hash" >"$STATE/sqlserver.hash"
    sq_note=started
  fi
  echo "sqlserver stand-in: $sq_note on 127.0.0.1:1433"
fi
echo "settings: $OUT/settings.env"
