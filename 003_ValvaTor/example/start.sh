#!/usr/bin/env bash
# Serves the example page: the SQL Server stand-in on 14330, the FastCGI server on 9000 and
# nginx on 8080, all on 127.0.0.1. Ctrl-C stops them.
set -e
cd "$(dirname "$0")"
dotnet build ../../stubs/SqlServer/SqlServer.csproj -v q -nologo
dotnet build ../src/ValvaTor.csproj -v q -nologo
mkdir -p bin
cp ../src/bin/Debug/net48/ValvaTor.dll bin/
trap 'kill 0' EXIT
mono ../../stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 seed.sql &
fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:9000 &
nginx -p "$PWD" -c nginx.conf &
echo "http://127.0.0.1:8080/Default.aspx"
wait
