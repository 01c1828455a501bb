#!/bin/bash
# Builds every project and runs every test project under Mono; last line: "N passed, N failed".
ROOT="$(cd "$(dirname "$0")" && pwd)"
cd "$ROOT"
export MONO_IOMAP=all
dotnet build BelneBex.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :91 -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 &
    XVFB=$!; export DISPLAY=:91; sleep 1
fi
passed=0; failed=0
for proj in tests/*/*.vbproj tests/*/*.csproj; do
    [ -f "$proj" ] || continue
    reg=$(mktemp -d)  # each test project gets a registry of its own
    out=$(MONO_REGISTRY_PATH=$reg dotnet test "$proj" --no-build -nologo 2>&1); rm -rf "$reg"; echo "$out" | tail -30
    p=$(echo "$out" | grep -oE "Passed: +[0-9]+" | grep -oE "[0-9]+" | paste -sd+ | bc); f=$(echo "$out" | grep -oE "Failed: +[0-9]+" | grep -oE "[0-9]+" | paste -sd+ | bc)
    [ -z "$p$f" ] && f=1
    passed=$((passed + ${p:-0})); failed=$((failed + ${f:-0}))
done
[ -n "${XVFB:-}" ] && kill $XVFB
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
