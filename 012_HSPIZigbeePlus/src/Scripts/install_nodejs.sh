#!/bin/bash
# Installs Node.js (major version $1 or later) and npm from the system's packages.
set -e
sudo apt-get update
sudo apt-get install -y nodejs npm
MAJOR=$(node -v | sed 's/^v\([0-9]*\).*/\1/')
if [ "$MAJOR" -lt "$1" ]; then echo "Node.js $MAJOR is older than $1" >&2; exit 1; fi
