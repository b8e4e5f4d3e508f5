#!/usr/bin/env bash
# Builds the back end and the stand-ins of stubs/ and starts them, the back end behind nginx
# (http://127.0.0.1:8080/).
#   ./run.sh start [entries.json]
#                     serves until stopped with Ctrl-C; the MongoDB stand-in loads the entries
#                     (an Extended JSON array) into the collection that src/Web.config names,
#                     the Dropbox stand-in serves the files of dropbox/
#   ./run.sh test     starts everything (the Dropbox stand-in on .run/dropbox), runs the tests
#                     in tests/, stops what it started and exits with the tests' result
set -e
entries=${2:+$(realpath "$2")}
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
mkdir -p "$run/temp"
dropbox=$root/dropbox
[ "$1" = test ] && dropbox=$run/dropbox
dotnet build tests -nologo -v q
dotnet build stubs -nologo -v q

pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait "${pids[@]}" 2>/dev/null || true; }
trap stop EXIT
trap 'exit 130' INT TERM

dotnet stubs/bin/Debug/net10.0/StandIns.dll src/Web.config "$dropbox" $entries > "$run/stubs.log" 2>&1 &
pids+=($!)
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
pids+=($!)
nginx -p "$run/" -c "$root/host/nginx.conf" &
pids+=($!)

# The first request starts the ASP.NET application.
python3 - <<'PY'
import time, urllib.request, urllib.error
for _ in range(120):
    try:
        urllib.request.urlopen("http://127.0.0.1:8080/AlertController.aspx", timeout=60); break
    except (urllib.error.URLError, OSError):
        time.sleep(1)
else:
    raise SystemExit("the back end did not start: see .run/fastcgi.log")
PY

case "$1" in
    test)
        dotnet test tests --no-build -nologo ;;
    *)
        echo "Serving http://127.0.0.1:8080/ (Ctrl-C stops)"
        wait ;;
esac
