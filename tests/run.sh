#!/usr/bin/env bash
# The project's test command: builds both programs and their tests, starts a private MariaDB, a
# CUPS queue (cups-pdf), an SMTP server and Xvfb, runs every test and ends with the line "N passed, N failed".
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
work=$(mktemp -d /tmp/pos-tests.XXXXXX)
export PATH="$root/stubs/bin:$PATH" XDG_DATA_HOME="$work/xdg" HOME="${HOME:-/root}" MONO_IOMAP=all
mkdir -p "$XDG_DATA_HOME"

# On exit the servers this run started are stopped (the database waited out, so its port is free again).
trap 'kill ${smtp_pid:-} 2>/dev/null; kill $(cat "$work/db/m.pid" 2>/dev/null) 2>/dev/null; while [ -e "$work/db/m.pid" ] && kill -0 $(cat "$work/db/m.pid" 2>/dev/null) 2>/dev/null; do sleep 0.2; done' EXIT

port=3409
while (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null; do port=$((port + 1)); done
export TEST_DB_PORT=$port
bash "$root/scripts/db.sh" "$work/db" "$port" || { echo "MariaDB did not start"; echo "0 passed, 1 failed"; exit 1; }

# Receipts and reports print to a cups-pdf queue named POS-80 (each job becomes a PDF under ~/PDF).
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  /usr/sbin/cupsd
  for i in $(seq 1 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
fi
lpstat -p POS-80 >/dev/null 2>&1 || { lpadmin -p POS-80 -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd && lpadmin -d POS-80; }

# Mail goes to a local SMTP server (Debian's aiosmtpd) that prints every message it receives to TEST_SMTP_LOG.
smtp=2525
while (echo > /dev/tcp/127.0.0.1/$smtp) 2>/dev/null; do smtp=$((smtp + 1)); done
export TEST_SMTP_PORT=$smtp TEST_SMTP_LOG="$work/smtp.log"
/usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:$smtp >"$TEST_SMTP_LOG" 2>&1 &
smtp_pid=$!
for i in $(seq 1 50); do (echo > /dev/tcp/127.0.0.1/$smtp) 2>/dev/null && break; sleep 0.2; done

passed=0; failed=0; status=0
for proj in "$root"/tests/*.Tests/*.vbproj; do
  log="$work/$(basename "$proj" .vbproj).log"
  timeout 1200 xvfb-run -a -s "-screen 0 1280x800x24" dotnet test "$proj" -c Release ${TEST_FILTER:+--filter "$TEST_FILTER"} >"$log" 2>&1 || status=1
  grep -E "error|Passed!|Failed!|\[FAIL\]|Failed |Assert|Exception" "$log" | grep -v "^\s*at " | head -60
  grep -q "No test matches the given testcase filter" "$log" && continue
  line=$(grep -E "(Passed|Failed)!" "$log" | tail -1)
  p=$(echo "$line" | sed -n 's/.*Passed: *\([0-9]*\).*/\1/p'); f=$(echo "$line" | sed -n 's/.*Failed: *\([0-9]*\).*/\1/p')
  [ -z "$line" ] && { f=1; status=1; tail -30 "$log"; }
  passed=$((passed + ${p:-0})); failed=$((failed + ${f:-0}))
done
[ "$failed" -gt 0 ] && status=1
echo "$passed passed, $failed failed"
exit $status
