#!/usr/bin/env bash
# Builds the example site and serves a fresh copy of it on 127.0.0.1 with fastcgi-mono-server4
# behind nginx. With a command given, runs it while the site is served (RD_EXAMPLE_URL names
# the site, RD_EXAMPLE_SITE its folder) and ends with its exit code; else serves until Ctrl+C.
# Both servers stop on exit.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8089}
fcgi_port=${FCGI_PORT:-9089}
export MONO_IOMAP=all
dotnet build "$here/Example.vbproj" -nologo -v q

run=$(mktemp -d)
chmod 755 "$run"
# The site's folder name holds a space, as Windows' "Program Files" does.
export RD_EXAMPLE_SITE="$run/example site"
cp -r "$here/site" "$RD_EXAMPLE_SITE"
mkdir -p "$RD_EXAMPLE_SITE/bin/fop"
ln -s /usr/bin/fop "$RD_EXAMPLE_SITE/bin/fop/fop.bat"
sed -e "s|RUN|$run|g" -e "s|FCGI_PORT|$fcgi_port|g" -e "s|PORT|$port|g" "$here/nginx.conf" > "$run/nginx.conf"

PATH="$(dirname "$here")/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$RD_EXAMPLE_SITE" /socket=tcp:127.0.0.1:$fcgi_port > "$run/fastcgi.log" 2>&1 &
fcgi_pid=$!
nginx -c "$run/nginx.conf" &
nginx_pid=$!
trap 'kill $fcgi_pid $nginx_pid; rm -rf "$run"' EXIT

export RD_EXAMPLE_URL="http://127.0.0.1:$port"
for i in $(seq 60); do
    [ "$(curl -s -o /dev/null -w '%{http_code}' "$RD_EXAMPLE_URL/")" = 502 ] || break
    sleep 1
done
echo "Serving $RD_EXAMPLE_URL/MakePdf.axd?Template=orders.xsl from $RD_EXAMPLE_SITE"
if [ $# -gt 0 ]; then
    "$@"
else
    wait $fcgi_pid
fi
