#!/usr/bin/env bash
# Installs what is missing, builds the site, starts PostgreSQL (schema loaded), the FTP and SMTP
# stand-ins and the host (nginx in front of fastcgi-mono-server4), and prints the page's URL.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
VAR=$ROOT/var
export MONO_IOMAP=all

need=()
for p in mono-fastcgi-server4 nginx postgresql python3-pyftpdlib python3-aiosmtpd; do
    dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
dotnet build src/App.vbproj -nologo -v q

# what an earlier start left running
for f in "$VAR"/*.pid; do [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true; done
[ -f "$VAR/nginx/nginx.pid" ] && kill "$(cat "$VAR/nginx/nginx.pid")" 2>/dev/null || true
sleep 1
mkdir -p "$VAR/nginx/tmp" "$VAR/ftp"

# PostgreSQL: role and database cas, the schema, and the hospital's row pointed at the stand-ins
service postgresql start >/dev/null
psql_su() { su postgres -c "psql -qtA -v ON_ERROR_STOP=1 $*"; }
[ "$(psql_su -c "\"SELECT 1 FROM pg_roles WHERE rolname = 'cas'\"")" = 1 ] || psql_su -c "\"CREATE ROLE cas LOGIN PASSWORD 'cas'\""
if [ "$(psql_su -c "\"SELECT 1 FROM pg_database WHERE datname = 'cas'\"")" != 1 ]; then
    psql_su -c "\"CREATE DATABASE cas OWNER cas\""
    PGPASSWORD=cas psql -qh localhost -U cas -d cas -v ON_ERROR_STOP=1 -f db/schema.sql
fi
PGPASSWORD=cas psql -qh localhost -U cas -d cas -v ON_ERROR_STOP=1 <<'SQL'
INSERT INTO HOSPITAL (HOC_CODE, HOC_NAME, HOC_ADD1, HOC_ADD2, HOC_WEB_IMAGEPATH, HOC_FTPPATH, HOC_FTPUSER, HOC_FTPPWD,
                      HOC_MAILSERVER, HOC_MAILPORT, HOC_MAILID)
VALUES ('HO1', 'City Hospital', '1 Main Road', 'Town', 'http://localhost:8080/store', 'ftp://localhost:2121', 'claims', 'claims',
        'localhost', 2525, 'claims@hospital.test')
ON CONFLICT (HOC_CODE) DO UPDATE SET HOC_WEB_IMAGEPATH = EXCLUDED.HOC_WEB_IMAGEPATH, HOC_FTPPATH = EXCLUDED.HOC_FTPPATH,
    HOC_FTPUSER = EXCLUDED.HOC_FTPUSER, HOC_FTPPWD = EXCLUDED.HOC_FTPPWD, HOC_MAILSERVER = EXCLUDED.HOC_MAILSERVER,
    HOC_MAILPORT = EXCLUDED.HOC_MAILPORT, HOC_SSL = '0', HOC_MAILPWD = '';
SQL

# the hospital's FTP store and mail server (stand-ins)
setsid /usr/bin/python3 stubs/ftpstore.py "$VAR/ftp" >"$VAR/ftp.log" 2>&1 &
echo $! >"$VAR/ftp.pid"
setsid /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$VAR/mail" >"$VAR/smtp.log" 2>&1 &
echo $! >"$VAR/smtp.pid"

# the site
setsid fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 >"$VAR/mono.log" 2>&1 &
echo $! >"$VAR/mono.pid"
nginx -p "$VAR/nginx" -c "$ROOT/host/nginx.conf"
for _ in $(seq 60); do
    curl -fso /dev/null http://localhost:8080/SignIn.axd && break
    sleep 1
done
curl -fso /dev/null http://localhost:8080/SignIn.axd
echo "http://localhost:8080/Insurance/batchdetailsview.aspx?BatchNo=1"
