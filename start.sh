#!/bin/sh
# Builds the site and starts its servers on this machine: a PostgreSQL cluster of its own with
# schema.sql loaded, the SQL Server stand-in, the Mono FastCGI server and nginx.
#   sh start.sh        serves http://127.0.0.1:8089/movie_list.aspx until stopped (Ctrl+C)
#   sh start.sh test   runs the tests against a new database instead, then stops the servers
set -e
top=$(cd "$(dirname "$0")" && pwd)
run=$top/.run
mkdir -p "$run"
export PATH="$top/stubs:$PATH"

# the tests build the site too; nothing is built once the site runs
if [ "$1" = test ]; then dotnet build "$top/tests"; else dotnet build "$top/src/moviesample.vbproj"; fi
dotnet build "$top/stubs/SqlServer/SqlServer.vbproj"

# PostgreSQL's own user runs its cluster, in a folder of that user's
data=/var/lib/postgresql/movie_sample${1:+_$1}
pg() { (cd / && runuser -u postgres -- /usr/lib/postgresql/15/bin/"$@"); }
[ "$1" = test ] && rm -rf "$data"

pids=
stop() {
    [ -n "$pids" ] && kill $pids 2>/dev/null
    [ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null
    pg pg_ctl -D "$data" -m fast stop >/dev/null 2>&1 || true
}
trap stop EXIT
trap 'exit 130' INT TERM

if [ ! -d "$data" ]; then
    pg initdb -D "$data" -A trust -E UTF8 --no-locale >/dev/null
    new=1
fi
pg pg_ctl -D "$data" -l "$data/log" -w -o "-p 54329 -k $data -c listen_addresses=127.0.0.1" start
if [ -n "$new" ]; then
    psql -h 127.0.0.1 -p 54329 -U postgres -q -c 'create database movie'
    psql -h 127.0.0.1 -p 54329 -U postgres -q -d movie -v ON_ERROR_STOP=1 -f "$top/schema.sql"
fi

mono "$top/stubs/SqlServer/bin/SqlServer.exe" "$top/src/Web.config" & pids="$pids $!"
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9009 >"$run/fastcgi.log" 2>&1 & pids="$pids $!"
cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8089;
        root $top/src;
        index movie_list.aspx;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9009;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
# the first request compiles the pages
for i in $(seq 60); do
    curl -sf -o /dev/null http://127.0.0.1:8089/movie_list.aspx && break
    sleep 1
done

if [ "$1" = test ]; then
    dotnet test --no-build "$top/tests"
else
    echo "The site: http://127.0.0.1:8089/movie_list.aspx (Ctrl+C stops it)"
    wait
fi
