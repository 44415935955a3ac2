#!/bin/bash
# Builds SolviRex and starts it: the SQL Server stand-in (127.0.0.1:1433), Mono's FastCGI server
# (127.0.0.1:9000) and nginx, then prints the URL and runs until stopped (Ctrl-C), when it stops
# what it started. SOLVIREX_DB names the stand-in's database file (a new file gets schema.sql).
set -e
root=$(cd "$(dirname "$0")" && pwd)
dotnet build -nologo -v q "$root/src/SolviRex.vbproj"
dotnet build -nologo -v q "$root/stubs/SqlServer/SqlServer.vbproj"
run=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
dotnet "$root/stubs/SqlServer/bin/SqlServer.dll" 1433 "${SOLVIREX_DB:-$root/src/App_Data/SolviRex.db}" "$root/src/App_Data/schema.sql" &
pids+=($!)
PATH="$root/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 &
pids+=($!)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -c "$run/nginx.conf" -p "$run" &
pids+=($!)
for _ in $(seq 120); do
    curl -sf -o /dev/null http://127.0.0.1:8080/Content/Site.css && break
    sleep 1
done
echo "SolviRex: http://127.0.0.1:8080/"
wait
