#!/bin/bash
# Builds both programs, the stand-ins (stubs/) and the tests, then runs all the tests, one at a time.
set -e
cd "$(dirname "$0")"
dotnet test WindowsApplication4/tests
dotnet test WindowsApplication1/tests
