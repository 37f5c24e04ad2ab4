#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in (stubs/) and an FTP server on 127.0.0.1, and runs
# the tests on Xvfb with a registry of their own (HOME in a temporary folder).
set -eu
cd "$(dirname "$0")/.."
dotnet build stubs/SqlServerStub -nologo -v q
dotnet build tests/JKOPT2ZENTRADA.Tests -nologo -v q
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
work=$(mktemp -d)
mkdir -p "$work/ftp" "$work/home"
mono stubs/SqlServerStub/bin/Debug/net48/SqlServerStub.exe 14330 "$work/erp.db" stubs/seed.sql > "$work/sql.log" 2>&1 &
sql=$!
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d "$work/ftp" -u jk -P haslo > "$work/ftp.log" 2>&1 &
ftp=$!
trap 'kill $sql $ftp 2>/dev/null; rm -rf "$work"' EXIT
for port in 14330 2121; do
  for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
HOME="$work/home" TMPDIR="$work" JK_SQL=127.0.0.1,14330 JK_FTP=ftp://127.0.0.1:2121 JK_FTP_KATALOG="$work/ftp" MONO_IOMAP=all \
  xvfb-run -a mono "$runner" tests/JKOPT2ZENTRADA.Tests/bin/Debug/net48/JKOPT2ZENTRADA.Tests.dll "$@"
