#!/usr/bin/env bash
# Starts the program under Mono. The QuickBooks stand-in serves the company file named by
# QBFC_COMPANY_FILE; the first start copies the sample company there. Without a display it uses Xvfb.
cd "$(dirname "$0")" || exit 1
./setup.sh && dotnet build WeldavanPowerPack/src/WeldavanPowerPack.vbproj -v q -nologo || exit 1
export QBFC_COMPANY_FILE="${QBFC_COMPANY_FILE:-$HOME/PowerPack/Company.xml}"
mkdir -p "$(dirname "$QBFC_COMPANY_FILE")"
[ -f "$QBFC_COMPANY_FILE" ] || cp stubs/QBFC4Lib/SampleCompany.xml "$QBFC_COMPANY_FILE"
export MONO_IOMAP=all LANG="${LANG:-en_US.UTF-8}"
run="mono bin/WeldavanPowerPack/WeldavanPowerPack.exe"
if [ -n "$DISPLAY" ]; then exec $run; else exec xvfb-run -a $run; fi
