#!/usr/bin/env bash
# Builds every part's test projects (*/*.Tests/*.csproj, */*.Tests/*.vbproj) and examples
# (*/example/*.csproj, */example/*.vbproj), then runs each test assembly under Mono with
# xunit.console. Exits non-zero if any build or test fails.
set -uo pipefail
cd "$(dirname "$0")"
shopt -s nullglob
export MONO_IOMAP=all
tmp=$(mktemp -d)
trap 'rm -rf "$tmp"' EXIT
# Mono keeps the user's certificate store under $XDG_CONFIG_HOME: never the real one here.
export XDG_CONFIG_HOME=$tmp/config

tests=(*/*.Tests/*.csproj */*.Tests/*.vbproj)
if [ ${#tests[@]} -eq 0 ]; then
    echo "no test projects found"
    exit 1
fi

fail=0
declare -A broken
for p in "${tests[@]}" */example/*.csproj */example/*.vbproj; do
    echo "== build $p"
    if ! dotnet build "$p" -nologo -v q; then
        broken[$p]=1
        fail=1
    fi
done

runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
passed=0
failed=0
for p in "${tests[@]}"; do
    if [ -n "${broken[$p]:-}" ]; then
        echo "== not run, build failed: $p"
        failed=$((failed + 1))
        continue
    fi
    dll=$(dirname "$p")/bin/Debug/net48/$(basename "${p%.*}").dll
    echo "== test $dll"
    # Each test assembly gets an empty store folder of its own and a virtual display.
    export XDG_CONFIG_HOME=$(mktemp -d "$tmp/config.XXXX")
    xvfb-run -a mono "$runner" "$dll" | tee "$tmp/out" || fail=1
    read -r total errors nfailed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$tmp/out")
    if [ -z "${total:-}" ]; then
        failed=$((failed + 1))
        fail=1
    else
        passed=$((passed + total - nfailed - skipped))
        failed=$((failed + nfailed + errors))
    fi
    unset total
done

echo "$passed passed, $failed failed"
exit $fail
