#!/bin/bash
# Serves the web guide: fastcgi-mono-server4 (restarted whenever it exits or the site's web.config changes, between
# requests) behind nginx on 127.0.0.1. Runs in the background and returns once the site answers.
# Usage: serve.sh [start|stop]   Settings (environment): WEBGUIDE_PORT (8090), WEBGUIDE_FCGI_PORT (9123),
# WEBGUIDE_SITE (the site folder, default src/ beside this script), WEBGUIDE_RUN (pids, logs, recorder state).
# MONO_REGISTRY_PATH (default ../out/registry, as ./start.sh: the Media Center's Recording key with its RecordPath).
HERE="$(cd "$(dirname "$0")" && pwd)"
ROOT="$(cd "$HERE/.." && pwd)"
PORT="${WEBGUIDE_PORT:-8090}"
FCGI_PORT="${WEBGUIDE_FCGI_PORT:-9123}"
SITE="$(cd "${WEBGUIDE_SITE:-$HERE/src}" && pwd)"
RUN="${WEBGUIDE_RUN:-$ROOT/out/webguide}"
MEDIA=/tmp/webguide3-media

stop() {
    touch "$RUN/stop"
    [ -f "$RUN/supervisor.pid" ] && kill "$(cat "$RUN/supervisor.pid")" 2>/dev/null
    [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null && kill -CONT "$(cat "$RUN/fastcgi.pid")"
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
    for i in $(seq 50); do
        (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null || (exec 3<>/dev/tcp/127.0.0.1/$FCGI_PORT) 2>/dev/null || break
        sleep 0.1
    done
    rm -f "$RUN/supervisor.pid" "$RUN/fastcgi.pid" "$RUN/nginx.pid"
}

mkdir -p "$RUN/state" "$RUN/tmp"
if [ "$1" = "stop" ]; then stop; exit 0; fi
stop
rm -f "$RUN/stop"

[ -f "$SITE/bin/webguide3.dll" ] || dotnet build "$HERE/src/webguide3.vbproj" -nologo -v q || exit 1

# Sample media for the media page (the folders web.config names).
mkdir -p "$MEDIA/videos/Holiday" "$MEDIA/music" "$MEDIA/pictures"
[ -f "$MEDIA/videos/Welcome.wmv" ] || echo "sample video" > "$MEDIA/videos/Welcome.wmv"
[ -f "$MEDIA/videos/Holiday/Beach.wmv" ] || echo "sample holiday video" > "$MEDIA/videos/Holiday/Beach.wmv"
[ -f "$MEDIA/music/Song.mp3" ] || echo "sample song" > "$MEDIA/music/Song.mp3"
[ -f "$MEDIA/pictures/Photo.jpg" ] || cp "$SITE/images/button.gif" "$MEDIA/pictures/Photo.jpg"

export LANG=en_US.UTF-8
export MONO_IOMAP=all
export MCE_SYSTEM_FOLDER="$ROOT/stubs/MediaCenter/system32"   # the Media Center stand-in's ehome folder is beside it
export MCE_STATE_FOLDER="${MCE_STATE_FOLDER:-$RUN/state}"
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$ROOT/out/registry}"
export no_proxy="localhost,127.0.0.1"

cat > "$RUN/nginx.conf" <<EOF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx_error.log;
events { worker_connections 64; }
http {
    include /etc/nginx/mime.types;
    default_type application/octet-stream;
    access_log $RUN/nginx_access.log;
    client_body_temp_path $RUN/tmp/body; fastcgi_temp_path $RUN/tmp/fastcgi; proxy_temp_path $RUN/tmp/proxy;
    uwsgi_temp_path $RUN/tmp/uwsgi; scgi_temp_path $RUN/tmp/scgi;
    server {
        listen 127.0.0.1:$PORT;
        root $SITE;
        index default.aspx;
        location ~ (/bin/|/obj/|\.config$|\.vb$|\.vbproj$|\.ascx$) { return 404; }
        location ~ \.(aspx|asax|axd)$ {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
EOF

# Supervisor: holds the FastCGI socket (perl opens it) and runs the FastCGI server on it (as its standard input,
# --socket=pipe), again whenever it exits or the site's web.config, Global.asax or bin/*.dll change, until "stop".
# Mono's own restart on such a change is off (MONO_MANAGED_WATCHER): it unloads the application without waiting for the
# requests in it. The old server is stopped once no request is in flight in it; requests that come meanwhile wait in
# the socket's queue for the new server.
supervise() {
    files() { stat -c %y "$SITE"/web.config "$SITE"/Global.asax "$SITE"/bin/*.dll 2>&1; }
    busy() { ss -Htnp state established "( sport = :$FCGI_PORT )" | grep -q "pid=$pid,"; }
    exec 3<&0 < /dev/null
    while [ ! -f "$RUN/stop" ]; do
        (cd "$SITE" && MONO_MANAGED_WATCHER=disabled exec fastcgi-mono-server4 --applications=/:"$SITE" --socket=pipe \
            --logfile="$RUN/fastcgi.log" --loglevels=Standard <&3 >> "$RUN/fastcgi.out" 2>&1) &
        pid=$!; echo $pid > "$RUN/fastcgi.pid"; old=$(files)
        while kill -0 $pid 2>/dev/null && [ "$(files)" = "$old" ]; do sleep 0.2; done
        until kill -STOP $pid 2>/dev/null && sleep 0.05 && ! busy; do
            kill -CONT $pid 2>/dev/null || break; while busy; do sleep 0.02; done
        done
        kill -KILL $pid 2>/dev/null; wait $pid 2>/dev/null
        sleep 0.5
    done
}
export -f supervise; export RUN SITE FCGI_PORT
perl -MSocket -e 'socket(my $s, PF_INET, SOCK_STREAM, 0); setsockopt($s, SOL_SOCKET, SO_REUSEADDR, 1);
    bind($s, sockaddr_in(shift, INADDR_LOOPBACK)) && listen($s, 64) && open(STDIN, "<&", $s) or die "$!\n"; exec @ARGV' \
    $FCGI_PORT bash -c supervise >> "$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/supervisor.pid"

nginx -c "$RUN/nginx.conf" || { stop; exit 1; }

for i in $(seq 150); do
    code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/about.aspx")
    [ "$code" = "200" -o "$code" = "302" ] && { echo "web guide: http://127.0.0.1:$PORT/"; exit 0; }
    sleep 0.2
done
echo "web guide did not answer; see $RUN" >&2
exit 1
