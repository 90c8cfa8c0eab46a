#!/bin/bash
# Starts the Updater on a stand-in RMS machine (see rms-machine.sh) in a new temporary folder,
# setting up INSTALL_FOLDER (the sample install folder stubs/DalsafenRMS where none is given).
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
install=$(cd "${1:-$stubs/DalsafenRMS}" && pwd)
dotnet build "$stubs/../src/Updater.vbproj" -nologo -v q
machine=$(mktemp -d)
bash "$stubs/rms-machine.sh" "$machine"
echo "RMS machine: $machine"
cd "$machine"
MONO_IOMAP=all MONO_REGISTRY_PATH="$machine/registry" mono "$stubs/../src/bin/Debug/net48/Updater.exe" "$install"
