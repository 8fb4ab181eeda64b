#!/usr/bin/env bash
# "bash backend.sh" builds the back end and serves it in the foreground under ASP.NET on Mono:
# fastcgi-mono-server4 with the app (src/) at /Autoprov2016/Webservice, behind nginx on 127.0.0.1:PORT
# (default 80). AUTOPROV_PROFILES names the profile store (default stubs/profiles.xml). Ctrl-C ends both.
# "bash backend.sh test" builds, serves on a spare port, runs all tests and ends the servers.
cd "$(dirname "$0")" || exit 1
export AUTOPROV_PROFILES=${AUTOPROV_PROFILES:-$PWD/stubs/profiles.xml}
free() { ! (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

if [ "$1" = test ]; then
  dotnet build tests || exit 1
  PORT=18080; until free $PORT && free $((PORT + 1)); do PORT=$((PORT + 2)); done
  PORT=$PORT NO_BUILD=1 bash backend.sh & server=$!
  for _ in $(seq 60); do free $((PORT + 1)) || break; sleep 1; done
  BACKEND_URL=http://127.0.0.1:$PORT/Autoprov2016/Webservice/ dotnet test tests --no-build; rc=$?
  kill $server; wait $server
  exit $rc
fi

[ -n "$NO_BUILD" ] || dotnet build src || exit 1
PORT=${PORT:-80}; run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off; user root; pid $run/nginx.pid; error_log stderr;
events {}
http {
  access_log off; client_body_temp_path $run; fastcgi_temp_path $run;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME $PWD/src\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((PORT + 1));
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/Autoprov2016/Webservice:"$PWD/src/" /socket=tcp:127.0.0.1:$((PORT + 1)) & fastcgi=$!
nginx -e stderr -p "$run" -c "$run/nginx.conf" & web=$!
trap 'kill $fastcgi $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
wait
