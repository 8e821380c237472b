#!/bin/bash
# Builds BackEnd.sln, then runs every test assembly under tests/ with xunit's net48 console
# runner under Mono, each as a child of the host stand-in stubs/bin/ViewMateProfessional (the way
# the host starts an add-on). Exits non-zero when the build or any test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all

dotnet build BackEnd.sln -nologo -v q -clp:ErrorsOnly || exit 1

packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

# The WinForms tests need a display: without one, a private Xvfb serves them.
if [ -z "${DISPLAY:-}" ] && command -v Xvfb >/dev/null; then
    Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    xvfb=$!; export DISPLAY=:97
fi

# The web-services stand-in (stubs/WebServices) serves the tests on port 8731 until the end.
webdata=$(mktemp -d)
mono stubs/WebServices/bin/WebServicesHost.exe 8731 "$webdata" >/dev/null 2>&1 &
webhost=$!
trap 'kill $webhost ${xvfb:-} 2>/dev/null; rm -rf "$webdata"' EXIT
for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/8731) 2>/dev/null && break; sleep 0.2; done

passed=0; failed=0; status=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
    log=$(mktemp)
    stubs/bin/ViewMateProfessional mono "$runner" "$dll" -noshadow 2>&1 | tee "$log"
    [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
    read -r t e f s < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | tail -1)
    if [ -z "${t:-}" ]; then status=1; failed=$((failed + 1)); else
        passed=$((passed + t - f - s)); failed=$((failed + f + e)); fi
    rm -f "$log"; t=""
done
echo "Tests: $passed passed, $failed failed"
[ "$failed" -eq 0 ] || status=1
exit $status
