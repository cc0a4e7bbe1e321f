#!/usr/bin/env bash
# Starts or stops the web app (003_FenleTia/src) on 127.0.0.1: fastcgi-mono-server4 runs the application,
# nginx (config: 003_FenleTia/nginx.conf) serves it on port $PORT (default 8080).
#   003_FenleTia/start.sh start   builds if needed, starts both, waits for the first page
#   003_FenleTia/start.sh stop    stops exactly the processes it started (pids in 003_FenleTia/run)
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
APP="$HERE/src"
RUN="$HERE/run"
PORT="${PORT:-8080}"
FCGI_PORT="${FCGI_PORT:-9080}"

stop_pid() {  # stop_pid NAME: ends the process whose pid is in run/NAME.pid, if it is still running
	local file="$RUN/$1.pid"
	[ -f "$file" ] || return 0
	local pid
	pid="$(cat "$file")"
	if [ -n "$pid" ] && kill -0 "$pid" 2>/dev/null; then
		kill "$pid"
		for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
		echo "stopped $1 (pid $pid)"
	fi
	rm -f "$file"
}

build_if_needed() {
	local dll="$APP/bin/FenleTia.dll"
	if [ ! -f "$dll" ] || [ -n "$(find "$APP" "$HERE/../stubs" \( -name '*.cs' -o -name '*.csproj' -o -name '*.xml' \) -newer "$dll" -not -path '*/obj/*' -not -path '*/bin/*' | head -1)" ]; then
		dotnet build "$APP/FenleTia.csproj" -nologo -v q
	fi
}

start() {
	if [ -f "$RUN/nginx.pid" ] || [ -f "$RUN/fastcgi.pid" ]; then
		echo "already started (pid files in $RUN); run: $0 stop" >&2
		exit 1
	fi
	build_if_needed
	mkdir -p "$RUN/tmp"
	sed -e "s|@RUN@|$RUN|g" -e "s|@ROOT@|$APP|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" \
		"$HERE/nginx.conf" > "$RUN/nginx.conf"

	fastcgi-mono-server4 --applications=/:"$APP" --socket=tcp:127.0.0.1:"$FCGI_PORT" --printlog \
		> "$RUN/fastcgi.log" 2>&1 < /dev/null &
	echo $! > "$RUN/fastcgi.pid"

	nginx -p "$RUN" -c "$RUN/nginx.conf"
	for _ in $(seq 1 50); do [ -s "$RUN/nginx.pid" ] && break; sleep 0.1; done

	echo "fastcgi-mono-server4 pid $(cat "$RUN/fastcgi.pid"), nginx pid $(cat "$RUN/nginx.pid")"
	# The first request compiles the pages; wait for the login page to answer.
	for _ in $(seq 1 120); do
		if curl -s -o /dev/null -m 60 -w '%{http_code}' "http://127.0.0.1:$PORT/Account/Login" | grep -q 200; then
			echo "serving http://127.0.0.1:$PORT/"
			return 0
		fi
		sleep 1
	done
	echo "the app did not answer; see $RUN/fastcgi.log" >&2
	exit 1
}

case "${1:-}" in
	start) start ;;
	stop) stop_pid nginx; stop_pid fastcgi ;;
	*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
