#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb), builds both parts, then runs what is asked:
#   bash run.sh test         runs all tests
#   bash run.sh mediasync    starts MediaSync
set -euo pipefail
cd "$(dirname "$0")"

missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v xvfb-run >/dev/null || missing+=(xvfb xauth)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends "${missing[@]}"
fi

projects=(001_MediaSync/tests/MediaSync.Tests.vbproj)
for project in "${projects[@]}"; do
  dotnet build "$project" -nologo -v quiet -clp:ErrorsOnly
done

# Windows Forms needs a display: use Xvfb where there is none.
display() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1024x768x24" "$@"; fi; }

case "${1:-}" in
  test)
    xunit="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
    display mono "$xunit" 001_MediaSync/tests/bin/Debug/net48/MediaSync.Tests.dll
    ;;
  mediasync)
    display mono 001_MediaSync/src/bin/Debug/net48/MediaSync.exe
    ;;
  *)
    echo "usage: bash run.sh test | mediasync" >&2
    exit 2
    ;;
esac
