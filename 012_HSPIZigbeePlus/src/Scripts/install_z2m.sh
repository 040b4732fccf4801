#!/bin/bash
# Installs Zigbee2MQTT version $1 into ./Data/ZigbeePlus/zigbee2mqtt (run from the HomeSeer folder).
# A package file zigbee2mqtt-$1.tgz beside this script is installed in place of the registry's.
set -e
PACKAGE="zigbee2mqtt@$1"
LOCAL_PACKAGE="$(dirname "$0")/zigbee2mqtt-$1.tgz"
if [ -f "$LOCAL_PACKAGE" ]; then PACKAGE="$(realpath "$LOCAL_PACKAGE")"; fi
mkdir -p ./Data/ZigbeePlus/zigbee2mqtt/data
cd ./Data/ZigbeePlus/zigbee2mqtt
TARBALL=$(npm pack "$PACKAGE" --silent)
tar -xzf "$TARBALL" --strip-components=1 --skip-old-files
rm "$TARBALL"
npm install --omit=dev --no-audit --no-fund
