#!/bin/bash
# Builds every part and runs all the tests, after installing what a fresh Debian machine lacks.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-complete xvfb xauth
fi
export MONO_IOMAP=all
xvfb-run -a dotnet test Generic.slnx
