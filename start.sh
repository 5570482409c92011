#!/usr/bin/env bash
# Starts the program with the stand-ins it needs, e.g.  ./start.sh /action=DeleteMedia /mediaId=1000 /silent
# Builds it, starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:${SQL_PORT:-14330} unless
# something already listens there, and on first use makes the profile Profile1 pointing at it and
# the databases PlayoutSecurity and Playout1 from the schema scripts.
set -uo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${SQL_PORT:-14330}
data=${SQL_DATA:-$HOME/.local/share/GaldeLio/SqlData}
sqlserver="$here/stubs/SqlServer/bin/Debug/net48/SqlServer.exe"

dotnet build "$here/src/GaldeLio.vbproj" -nologo -v q >/dev/null || exit 1
dotnet build "$here/stubs/SqlServer/SqlServer.vbproj" -nologo -v q >/dev/null || exit 1

mkdir -p "$data"
if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
    nohup mono "$sqlserver" serve --port "$port" --data "$data" >"$data/server.log" 2>&1 &
    for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
fi
[ -f "$data/PlayoutSecurity.sqlite" ] || mono "$sqlserver" run --data "$data" --database PlayoutSecurity --file "$here/src/Schema/SecurityDatabase.sql"
[ -f "$data/Playout1.sqlite" ] || mono "$sqlserver" run --data "$data" --database Playout1 --file "$here/src/Schema/PlayoutDatabase.sql"

profiles="${XDG_CONFIG_HOME:-$HOME/.config}/GaldeLio/Profiles"
if [ ! -f "$profiles/Profile1.json" ]; then
    mkdir -p "$profiles"
    printf '{"FileLocations":{"SqlConnectionSettings":{"ConnectionString":"Data Source=127.0.0.1,%s;User ID=sa;Password=stand-in;"}}}\n' "$port" >"$profiles/Profile1.json"
fi

exec mono "$here/src/bin/Debug/net48/GaldeLio.exe" "$@"
