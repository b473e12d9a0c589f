#!/usr/bin/env bash
# Installs what is missing, builds, starts the stand-ins, runs the tests and stops the stand-ins.
. "$(dirname "$0")/host/setup.sh"
dotnet test tests
