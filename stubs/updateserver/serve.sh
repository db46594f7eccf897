#!/usr/bin/env bash
# Stand-in for the vendor's update server (downloads.example and www.vendor.example in the Updater's code):
# python3's http.server on 127.0.0.1:80 serves the feeds and History.txt (files/) and the setup stand-in
# (stubs/setup, served under the three setup file names); an /etc/hosts entry points both host names at loopback.
# Usage: serve.sh start | stop
set -eu
here=$(cd "$(dirname "$0")" && pwd)
www=$here/bin/www
case "${1:-start}" in
start)
    grep -q " downloads.example" /etc/hosts || echo "127.0.0.1 downloads.example www.vendor.example" >> /etc/hosts
    dotnet build "$here/../setup/Setup.vbproj" -nologo -v quiet -clp:ErrorsOnly >/dev/null
    mkdir -p "$www"
    cp "$here"/files/* "$www"/
    for f in Ol_MonitorVIM Ol_MonitorVIM20 Ol_MonitorVIM_N; do
        cp "$here/../setup/bin/Debug/net48/Ol_MonitorVIM.exe" "$www/$f.exe"
    done
    if [ -f "$here/bin/server.pid" ] && kill -0 "$(cat "$here/bin/server.pid")" 2>/dev/null; then exit 0; fi
    nohup python3 -m http.server 80 --bind 127.0.0.1 --directory "$www" >"$here/bin/server.log" 2>&1 &
    echo $! > "$here/bin/server.pid"
    for _ in $(seq 50); do
        python3 -c "import urllib.request as u; u.urlopen('http://downloads.example/OlMonitorVIM.xml')" 2>/dev/null && exit 0
        sleep 0.1
    done
    echo "update server stand-in did not start" >&2; exit 1;;
stop)
    if [ -f "$here/bin/server.pid" ]; then kill "$(cat "$here/bin/server.pid")" 2>/dev/null || true; rm -f "$here/bin/server.pid"; fi;;
esac
