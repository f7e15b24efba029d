# Builds the installer, the stand-ins, the example host and the tests, starts the stand-ins and
# runs the tests under Xvfb with message boxes answered. Run from the project folder:
# bash tests/run.sh
set -e
for p in src stubs/Messaging stubs/SqlServer example tests; do dotnet build -v q -nologo -clp:ErrorsOnly "$p"; done
rm -rf run
. stubs/start.sh
trap 'kill $(jobs -p) 2>/dev/null' EXIT
NUNIT=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')nunit.consolerunner/3.22.0/tools/nunit3-console.exe
xvfb-run -a sh -c 'sh stubs/answer.sh run/answers.log & mono "$0" --inprocess --noresult "$1"; r=$?; kill $!; exit $r' \
  "$NUNIT" tests/bin/Debug/net48/Installer.Tests.dll
