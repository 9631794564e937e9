#!/bin/bash
# Builds both parts and their tests, then runs every test under Mono and Xvfb inside the network
# namespace of tools/netns.sh, with a tmpfs for the shared data folder and a temporary HOME.
set -e
cd "$(dirname "$0")/.."
mkdir -p .test-results /usr/share/ElveNix
for p in tests/ElveNix.Tests/ElveNix.Tests.vbproj tests/ElveNix.Updater.Tests/ElveNix.Updater.Tests.csproj; do
  dotnet build -c Release -nologo "$p" > .test-results/build.log || { grep -E "error" .test-results/build.log; exit 1; }
done
console=$(ls ~/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe)
rm -f .test-results/result.xml
bash tools/netns.sh unshare -m bash -c '
  mount -t tmpfs tmpfs /usr/share/ElveNix
  export HOME=$(mktemp -d)
  xvfb-run -a mono "$0" --noheader --labels=Before --result=.test-results/result.xml \
    tests/ElveNix.Tests/bin/Release/net48/ElveNix.Tests.dll \
    tests/ElveNix.Updater.Tests/bin/Release/net48/ElveNix.Updater.Tests.dll "$@"' "$console" "$@" 2> .test-results/stderr.log || true
run=$(grep -o '<test-run [^>]*>' .test-results/result.xml 2>/dev/null || true)
passed=$(sed -n 's/.* passed="\([0-9]*\)".*/\1/p' <<<"$run")
failed=$(sed -n 's/.* failed="\([0-9]*\)".*/\1/p' <<<"$run")
echo "${passed:-0} passed, ${failed:-1} failed"
[ "${failed:-1}" = 0 ] && [ "${passed:-0}" -gt 0 ]
