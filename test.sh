#!/bin/sh
# Builds everything and runs the tests under Mono (installs what it needs first).
# Ends with the line "N passed, N failed".
here=$(cd "$(dirname "$0")" && pwd)
cd "$here" || exit 1
pkgs="mono-complete libgdiplus xvfb xauth r-base-core r-cran-ks r-cran-deldir r-cran-mass r-cran-gplots libsqlite3-0"
if ! dpkg -s $pkgs >/dev/null 2>&1; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq && apt-get install -y -qq $pkgs >/dev/null || exit 1
fi
sh stubs/setup.sh || exit 1
dotnet build tests/GardaTia.Tests/GardaTia.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48*/xunit.console.exe 2>/dev/null | head -1)
[ -n "$runner" ] || runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net4*/xunit.console.exe | tail -1)
work=$(mktemp -d)
export MONO_IOMAP=all TEMP="$work" USERPROFILE="$work"
xvfb-run -a mono "$runner" tests/GardaTia.Tests/bin/Release/net48/GardaTia.Tests.dll -noshadow -parallel none > "$work/xunit.log" 2>&1
rc=$?
cat "$work/xunit.log"
total=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' "$work/xunit.log" | tail -1)
t=$(echo "$total" | sed -E 's/Total: ([0-9]+).*/\1/'); e=$(echo "$total" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); f=$(echo "$total" | sed -E 's/.*Failed: ([0-9]+)/\1/')
[ -n "$total" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((t - e - f)) passed, $((f + e)) failed"
[ "$rc" -eq 0 ] && [ "$((f + e))" -eq 0 ]
