#!/usr/bin/env bash
# Installs what the machine lacks, builds the library, its stand-ins, the tests and the example, and
# runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"

missing=()
for package in mono-devel libgdiplus xvfb xauth; do
  dpkg -s "$package" >/dev/null 2>&1 || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
  sudo=$([ "$(id -u)" = 0 ] || echo sudo)
  $sudo apt-get update -qq
  $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}"
fi

for project in stubs/SmallBasicLibrary.vbproj src/ZENLANIX.vbproj tests/ZENLANIX.Tests.vbproj examples/Example.vbproj; do
  dotnet build "$project" -nologo -v quiet
done

runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
# -noappdomain: FCSettings reads Assembly.GetEntryAssembly, which is Nothing in a runner's extra AppDomain.
xvfb-run -a mono "$runner" tests/bin/Debug/net48/ZENLANIX.Tests.dll -noappdomain -parallel none
