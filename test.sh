#!/bin/sh
# Builds everything and runs every test: under Xvfb, and in a network namespace of its own
# where only the loopback interface exists, so that nothing a test does leaves this machine.
# Needs root (for the namespace and the switch stand-in's ports 80 and 143).
set -e
cd "$(dirname "$0")"
dotnet build PhonePop.slnx -nologo -v quiet
# The print preview needs a printer: CUPS with its PDF printer.
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 100); do lpstat -r >/dev/null 2>&1 && break; sleep 0.2; done
lpstat -d 2>/dev/null | grep -q PDF || { lpadmin -p PDF -v cups-pdf:/ -E -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null; lpadmin -d PDF; }
xunit="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export PATH="$PWD/stubs/bin:$PATH"
cd bin
exec unshare --net sh -c "ip link set lo up && ip route add 224.0.0.0/4 dev lo &&
  xvfb-run -a -s '-screen 0 1280x1024x24' mono '$xunit' SollaRio.Tests.dll BITDRAGDROPLib.Tests.dll PhonePop.Tests.dll -parallel none -noshadow -noappdomain $*"
