#!/usr/bin/env bash
# Starts VelreRio on this machine: builds it, starts PostgreSQL and the stand-ins of stubs/
# on 127.0.0.1, fastcgi-mono-server4 with the application in src/ and nginx in front of it.
# Running it again starts what is not running and restarts the SQL Server stand-in when it was rebuilt.
set -e
root=$(cd "$(dirname "$0")" && pwd)
run=$root/run
mkdir -p "$run" "$root/DataServer"
port=8080
exec 9> "$run/start.lock"
flock 9

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_for() { for _ in $(seq 1 120); do listening "$1" && return 0; sleep 0.5; done; echo "port $1 did not open" >&2; return 1; }
# Stops a process this script started, by the pid it kept under run/
stop() { kill "$(cat "$run/$1.pid" 2> /dev/null)" 2> /dev/null || true; rm -f "$run/$1.pid"; }

# Build (incremental)
for p in src/VelreRio stubs/sqlserver/sqlserver stubs/velmerixservis/velmerixservis stubs/elogo/elogo; do
    dotnet build "$root/$p.vbproj" -nologo -v q > "$run/build.log" || { cat "$run/build.log"; exit 1; }
done

# PostgreSQL, under which the SQL Server stand-in keeps its databases
pg_ctlcluster 15 main start > /dev/null 2>&1 9>&- || true
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname='root'\"" | grep -q 1 ||
    su postgres -c "psql -qc 'CREATE ROLE root SUPERUSER LOGIN'"
psql -d postgres -qtAc "SELECT 1 FROM pg_database WHERE datname='sqlserver'" | grep -q 1 || createdb sqlserver
psql -d sqlserver -qc "CREATE EXTENSION IF NOT EXISTS citext" 2>/dev/null

# SQL Server stand-in on 127.0.0.1:1433
stamp=$(stat -c %Y "$root/stubs/sqlserver/bin/sqlserver.dll")
if [ "$stamp" != "$(cat "$run/sqlserver.stamp" 2>/dev/null)" ]; then
    stop sqlserver
    stop fastcgi
    while listening 1433 || listening 9000; do sleep 0.2; done
fi
if ! listening 1433; then
    echo "$stamp" > "$run/sqlserver.stamp"
    (cd "$root/stubs/sqlserver" || exit; nohup dotnet bin/sqlserver.dll sqlserver.ini > "$run/sqlserver.log" 2>&1 < /dev/null 9>&- & echo $! > "$run/sqlserver.pid")
    wait_for 1433
fi

# The Logo ERP database stand-in, made once as LOGO
(cd "$root/stubs/sqlserver" && dotnet bin/sqlserver.dll sqlserver.ini --script LOGO "$root/stubs/logo/logo.sql")

# POS-side service and e-invoice service stand-ins
# (the [VelmerixServis] serverport of setting.ini, as the stand-in reads it; run as a process named VelmerixServis)
servisport=$(awk -F= '/^\[/ {s = tolower($0) ~ /^\[velmerixservis\]/} s && tolower($1) ~ /^ *serverport *$/ {gsub(/[ \r]/, "", $2); print $2}' "$root/src/setting.ini")
if ! listening "${servisport:-37880}"; then
    DOTNET_ROOT=$(dirname "$(readlink -f "$(command -v dotnet)")") nohup "$root/stubs/velmerixservis/bin/VelmerixServis" "$root/src/setting.ini" \
        > "$run/velmerixservis.log" 2>&1 < /dev/null 9>&- &
fi
if ! listening 8091; then
    (cd "$root/stubs/elogo" || exit; nohup dotnet bin/elogo.dll > "$run/elogo.log" 2>&1 < /dev/null 9>&- &)
fi

# The ASP.NET host: fastcgi-mono-server4 with stubs/vbnc as Mono's VB compiler, nginx in front
if ! listening 9000; then
    PATH="$root/stubs/vbnc:$PATH" MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root/src" \
        /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 < /dev/null 9>&- &
    echo $! > "$run/fastcgi.pid"
fi
cat > "$run/nginx.conf" <<CONF
daemon on;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_max_body_size 50m;
    server {
        listen 127.0.0.1:$port;
        root $root/src;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_read_timeout 600;
        }
    }
}
CONF
listening "$port" || nginx -c "$run/nginx.conf" 9>&-
wait_for 9000
wait_for "$port"
echo "VelreRio: http://127.0.0.1:$port/sys_yonetimbaglanti.aspx"
