#!/usr/bin/env bash
# Builds the suite, then runs every test in a network and PID namespace of its own: only loopback
# exists there (so this machine's host name resolves to 127.0.0.1 alone, and nothing can reach
# another address), the services the tests need are started inside it on a fresh database (.run/test),
# and all of them end with it.
# bash stays the namespace's first process (so the services become its children, not xvfb-run's).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Suite.sln -nologo -clp:ErrorsOnly
exec unshare --net --pid --fork --mount-proc bash -c '
  ip link set lo up
  rm -rf .run/test
  RUN=$PWD/.run/test bash start-services.sh
  MONO_IOMAP=all xvfb-run -a dotnet test Suite.sln --no-build -m:1 "$@"
  exit $?' run-tests "$@"
