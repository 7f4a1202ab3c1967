#!/usr/bin/env bash
# ./run.sh test: builds the site and runs every test.
set -e
cd "$(dirname "$0")"
dotnet build src
dotnet test tests
