#!/usr/bin/env bash
# Installs what is missing, builds the solution and runs both test projects under Mono inside
# xvfb-run. Ends with one line "N passed, N failed" and exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth socat p7zip-full gcc openbox; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
gcc -shared -fPIC -o stubs/PtyModemLines/libptymodemlines.so stubs/PtyModemLines/ptymodemlines.c -ldl || exit 1
dotnet build Tools.slnx -nologo -v q || exit 1

runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$(mktemp -d)
passed=0
failed=0
for dll in tests/Tests/bin/Debug/net48/Tests.dll tests/VBTests/bin/Debug/net48/VBTests.dll; do
  out=$(LD_PRELOAD=$PWD/stubs/PtyModemLines/libptymodemlines.so xvfb-run -a mono "$runner" "$dll" -noshadow 2>&1)
  echo "$out"
  summary=$(echo "$out" | grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' | tail -n 1)
  if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
  read -r total errors fails skipped <<< "$(echo "$summary" | grep -Eo '[0-9]+' | tr '\n' ' ')"
  passed=$((passed + total - fails - skipped))
  failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
