#!/usr/bin/env bash
# Starts the stand-in back end in the background: fastcgi-mono-server4 serving this folder, behind nginx on
# 127.0.0.1:8089 (SOAP at /Alerter.asmx, comet at /comet.axd). stop.sh stops both.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
run="$here/run"
mkdir -p "$run"
dotnet build "$here/AlerterServer.csproj" -v q -nologo >/dev/null
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log $run/nginx-access.log;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:8089;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_read_timeout 120s;
            fastcgi_buffering off;
            root $here;
            fastcgi_pass 127.0.0.1:9071;
        }
    }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$here" /socket=tcp:127.0.0.1:9071 /logfile="$run/fastcgi.log" >"$run/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"
for i in $(seq 1 60); do
    if curl -sf -o /dev/null "http://127.0.0.1:8089/Alerter.asmx?wsdl"; then echo "stub back end up on 127.0.0.1:8089"; exit 0; fi
    sleep 1
done
echo "stub back end did not answer" >&2
exit 1
