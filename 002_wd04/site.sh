#!/usr/bin/env bash
# ./site.sh start | stop: serves src at http://127.0.0.1:8080/ (nginx in front of
# fastcgi-mono-server4) with a loopback mail server; logs, pids and mail.log go to run/.
set -e
cd "$(dirname "$0")"
here=$PWD
run=$here/run
stop() {
  for p in "$run"/*.pid; do
    [ -f "$p" ] && { kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; killed=1; }
  done
  [ -z "${killed:-}" ] || sleep 1
}
stop
[ "${1:-start}" = stop ] && exit 0
mkdir -p "$run"
dotnet build src -nologo -v q -clp:ErrorsOnly
[ -f src/App_Data/faq.db ] || sqlite3 src/App_Data/faq.db < src/App_Data/schema.sql
cat > "$run/nginx.conf" <<CONF
daemon on;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log $run/nginx-access.log;
  server {
    listen 127.0.0.1:8080;
    root $here/src;
    charset utf-8;
    location = / { rewrite ^ /DisplayFaqs.aspx last; }
    location / {
      fastcgi_pass 127.0.0.1:9080;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
/usr/bin/python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:25 >> "$run/mail.log" 2>&1 &
echo $! > "$run/smtpd.pid"
PATH=$here/stubs:$PATH fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:9080 > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"
# The first request compiles the pages, which takes a while.
for i in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/ && echo "serving http://127.0.0.1:8080/" && exit 0
  sleep 2
done
echo "the site did not answer; see $run" >&2; exit 1
