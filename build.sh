#!/usr/bin/env bash
# Builds every part and the stand-ins, then runs every test project under Mono
# (Windows Forms tests under Xvfb). Prints "N passed, N failed" at the end.
set -uo pipefail
cd "$(dirname "$0")"
top=$PWD

# The native stand-ins for kernel32, user32 and shell32 (stubs/win32).
for lib in kernel32 user32 shell32; do
  gcc -shared -fPIC -O2 -Wall -o "stubs/win32/lib$lib.so" "stubs/win32/$lib.c" || exit 1
done

dotnet build Backend.slnx -c Release || exit 1

# The SFTP tests' user and remote folder (needs root).
bash 003_RennoRen/tests/sftp-user.sh || exit 1

export MONO_IOMAP=all MONO_MANAGED_WATCHER=1
export LD_LIBRARY_PATH="$top/stubs/win32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0
for tests in */tests/*/bin/Release/net48/*.Tests.dll; do
  log=$(mktemp)
  xvfb-run -a mono "$runner" "$tests" -parallel none 2>&1 | tee "$log"
  summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" "$log" | tail -n 1)
  if [ -z "$summary" ]; then
    failed=$((failed + 1)); echo "no test summary from $tests"
  else
    total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
    errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
    fails=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
    skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
    passed=$((passed + total - fails - skipped)); failed=$((failed + fails + errors))
  fi
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
