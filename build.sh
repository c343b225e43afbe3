#!/bin/bash
# Builds both programs, the stand-ins (stubs/) and the tests, then runs all the tests, one at a time.
set -e
cd "$(dirname "$0")"
dotnet test 001_WindowsApplication4/tests
dotnet test 002_WindowsApplication1/tests
