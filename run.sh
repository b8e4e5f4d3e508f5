#!/usr/bin/env bash
# Builds the back end and starts it behind nginx (http://127.0.0.1:8080/).
#   ./run.sh start    serves until stopped with Ctrl-C
#   ./run.sh test     starts everything, runs the tests in tests/, stops what it started
#                     and exits with the tests' result
set -e
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
mkdir -p "$run/temp"
dotnet build tests -nologo -v q

pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait "${pids[@]}" 2>/dev/null || true; }
trap stop EXIT
trap 'exit 130' INT TERM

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
