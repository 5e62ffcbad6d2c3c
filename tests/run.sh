#!/bin/bash
# Installs what is missing (Debian packages), builds the stand-ins, the program, the example and
# the tests, and runs all tests under Xvfb. Prints xunit's summary; exits non-zero on a failure.
set -eo pipefail
cd "$(dirname "$0")/.."
need=""
for p in mono-devel xvfb xauth libssl-dev ca-certificates-mono make gcc openssl; do
    dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $need
fi
make -s -C stubs
bash stubs/https-binding.sh
dotnet build examples/CertExample -v q -nologo
dotnet build tests/WebICCService132.Tests -v q -nologo
export LD_LIBRARY_PATH="$PWD/stubs/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
cd tests/WebICCService132.Tests/bin/Debug/net48
xvfb-run -a mono "$runner" WebICCService132.Tests.dll -noappdomain -xml "$PWD/TestResults.xml" "$@"
