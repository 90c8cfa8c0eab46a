#!/bin/bash
# Stand-in RMS machine: lays out in DIR, the Updater's working folder, what SetupRMSPanel finds on
# a 64-bit Windows machine with Microsoft Retail Management System (RMS): RMS's Reports, HTML and
# ReceiptTemplates folders (reached through MONO_IOMAP=all), RegAsm under both names that Mono's
# Process.Start looks for, and RMS's Hooks key, empty, in DIR/registry (for MONO_REGISTRY_PATH).
set -e
dir=${1:?usage: rms-machine.sh DIR}
stubs=$(cd "$(dirname "$0")" && pwd)
rms="$dir/C:/Program Files (x86)/Microsoft Retail Management System/Store Operations"
mkdir -p "$rms/Reports" "$rms/HTML" "$rms/ReceiptTemplates" "$dir/C:/Windows/Microsoft.NET/Framework/v4.0.30319" \
  "$dir/registry/LocalMachine/software/wow6432node/microsoft/retail management system/store operations/hooks"
cp "$stubs/RegAsm" "$dir/C:/Windows/Microsoft.NET/Framework/v4.0.30319/RegAsm"
cp "$stubs/RegAsm" "$dir/C:\\Windows\\Microsoft.NET\\Framework\\v4.0.30319\\RegAsm"
