#!/usr/bin/env bash
# Builds everything and starts the site (through start.sh, in the background), waits until it
# answers, runs the xunit tests under Mono, stops the site and exits with the runner's code.
set -uo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
cd "$ROOT"
mkdir -p .run

# The tests' own pages (tests/*.aspx, their code in tests.dll) are served by the site for the run.
SITE=App
dotnet build Backend.slnx -nologo -clp:ErrorsOnly || exit 1
PAGES=$(cd tests && ls *.aspx 2> /dev/null)
for f in $PAGES; do cp "tests/$f" "$SITE/$f"; done
cp tests/bin/tests.dll tests/bin/xunit.*.dll "$SITE/bin/"

bash ./start.sh > .run/start.log 2>&1 &
START=$!
stop() {
  kill "$START" 2> /dev/null; wait "$START" 2> /dev/null
  for f in $PAGES; do rm -f "$SITE/$f"; done
  rm -f "$SITE"/bin/tests.dll "$SITE"/bin/xunit.*.dll
}
trap stop EXIT

until grep -q '^site on' .run/start.log; do
  if ! kill -0 "$START" 2> /dev/null; then
    echo "start.sh failed; the end of .run/start.log:"; tail -40 .run/start.log; exit 1
  fi
  sleep 2
done
# Any answer counts but nginx's own 502/504 (Mono still starting); the first request compiles.
deadline=$((SECONDS + 180))
code=000
while ((SECONDS < deadline)); do
  code=$(curl -s -o /dev/null -w '%{http_code}' -m 150 http://127.0.0.1:8080/)
  case $code in 000 | 502 | 504) sleep 2 ;; *) break ;; esac
done
echo "site answered HTTP $code"

PKG=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
MONO_IOMAP=all mono "${PKG%/}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/tests.dll 2>&1 | tee .run/tests.log
rc=${PIPESTATUS[0]}
# The runner's summary as a plain closing line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' .run/tests.log | tail -1 |
  { read -r t e f s && echo "tests: $((t - f - s)) passed, $((f + e)) failed, $s skipped"; }
exit "$rc"
