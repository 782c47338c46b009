#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb, pyftpdlib), builds both parts, then runs what is asked:
#   bash run.sh test         runs all tests
#   bash run.sh mediasync    starts MediaSync against the FTP and web servers of stubs/
#   bash run.sh example      starts LicenseGate's example
#   bash run.sh example etsy starts it with stubs/solvero-online.xml and the licence server stand-in
set -euo pipefail
cd "$(dirname "$0")"

missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v xvfb-run >/dev/null || missing+=(xvfb xauth)
/usr/bin/python3 -c "import pyftpdlib" 2>/dev/null || missing+=(python3-pyftpdlib)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends "${missing[@]}"
fi

projects=(001_MediaSync/tests/MediaSync.Tests.vbproj 002_SolveroLicensing/tests/LicenseGate.Tests.csproj 002_SolveroLicensing/example/Example.csproj)
for project in "${projects[@]}"; do
  dotnet build "$project" -nologo -v quiet
done

# Windows Forms needs a display: use Xvfb where there is none.
display() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1024x768x24" "$@"; fi; }

# Starts a server of stubs/ in the background until this script ends, and waits for its port.
servers=()
trap 'kill "${servers[@]}" 2>/dev/null || true' EXIT
serve() {
  local port=$1; shift
  /usr/bin/python3 "$@" >/dev/null 2>&1 &
  servers+=($!)
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && return; sleep 0.1; done
  echo "the server on port $port did not start" >&2; exit 1
}
mediasync_servers() {
  serve 2121 stubs/ftp_server.py
  serve 8021 -m http.server 8021 --bind 127.0.0.1 --directory stubs
}

case "${1:-}" in
  test)
    mediasync_servers
    serve 8090 stubs/licence_server.py
    xunit="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
    status=0
    log=$(mktemp)
    display mono 001_MediaSync/tests/bin/Debug/net48/MediaSync.Tests.exe 2>&1 | tee -a "$log" || status=1
    mono "$xunit" 002_SolveroLicensing/tests/bin/Debug/net48/LicenseGate.Tests.dll 2>&1 | tee -a "$log" || status=1
    # One closing line for both runs, from xunit's "Total: N, Errors: N, Failed: N" lines.
    awk '/Total:/ { gsub(",", ""); for (i = 1; i < NF; i++) { if ($i == "Total:") total += $(i + 1); if ($i == "Errors:" || $i == "Failed:") failed += $(i + 1) } }
         END { print "tests: " total - failed " passed, " failed " failed" }' "$log"
    exit $status
    ;;
  mediasync)
    mediasync_servers
    cp stubs/MediaSync.exe.config 001_MediaSync/src/bin/Debug/net48/MediaSync.exe.config
    display mono 001_MediaSync/src/bin/Debug/net48/MediaSync.exe
    ;;
  example)
    example=002_SolveroLicensing/example/bin/Debug/net48
    rm -f "$example/solvero-online.xml"
    if [ "${2:-}" = etsy ]; then
      serve 8090 stubs/licence_server.py
      cp stubs/solvero-online.xml "$example/"
    fi
    display mono "$example/Example.exe"
    ;;
  *)
    echo "usage: bash run.sh test | mediasync | example [etsy]" >&2
    exit 2
    ;;
esac
