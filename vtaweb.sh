#!/usr/bin/env bash
# Starts VtaWeb on this machine: the SQL Server stand-in on its data folder, then VtaWeb under Mono
# from the drive folder. Returns VtaWeb's exit code.
# Usage: ./vtaweb.sh DRIVE DATA [PORT], such as ./vtaweb.sh /V /V/Data 1433
here=$(cd "$(dirname "$0")" && pwd)
port=${3:-1433}
dotnet "$here/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$2" "$port" &
server=$!
for i in $(seq 300); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
(cd "$1" && MONO_IOMAP=all mono "$here/src/bin/Debug/net48/VtaWeb.exe")
code=$?
kill $server
exit $code
