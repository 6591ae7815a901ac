#!/usr/bin/env bash
# Builds every project (Backend.slnx); the web services land in the site's bin/.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Backend.slnx -nologo -v q -clp:ErrorsOnly
