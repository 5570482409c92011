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

# With /AzureStation= it also starts the Azure stand-in (stubs/Azure) on 127.0.0.1:14340, where the
# program's settings look for the key vault, data in AZURE_DATA; on first use it holds the sign-in
# the program's settings give and the settings of a station "Station1" using Playout1.
if printf '%s\n' "$@" | grep -qi '^/AzureStation='; then
    azure_data=${AZURE_DATA:-$HOME/.local/share/GaldeLio/AzureData}
    dotnet build "$here/stubs/Azure/Azure.vbproj" -nologo -v q >/dev/null || exit 1
    mkdir -p "$azure_data/secrets"
    [ -f "$azure_data/signin.json" ] || echo '{"TenantId":"galdelio-tenant","AppId":"galdelio-utility","Password":"stand-in"}' >"$azure_data/signin.json"
    [ -f "$azure_data/secrets/Station1" ] || printf '{"CultureCode":"en-GB","SharedSettings":{"FileLocations":{"SqlConnectionSettings":{"ConnectionString":"Data Source=127.0.0.1,%s;User ID=sa;Password=stand-in;"}}},"DatabasesLocationSettings":{"databaseName":"Playout1"},"ServiceBusEndPoint":"http://127.0.0.1:14340/"}\n' "$port" >"$azure_data/secrets/Station1"
    if ! (exec 3<>/dev/tcp/127.0.0.1/14340) 2>/dev/null; then
        nohup mono "$here/stubs/Azure/bin/Debug/net48/Azure.exe" --port 14340 --data "$azure_data" >"$azure_data/server.log" 2>&1 &
        for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14340) 2>/dev/null && break; sleep 0.1; done
    fi
fi

# The AI voice link actions also get the AI voice stand-in (stubs/AiVoice) on 127.0.0.1:14350, where
# a station's AiVoice settings look for the service by default.
if printf '%s\n' "$@" | grep -qi '^/action=GenerateAiVoiceLink'; then
    dotnet build "$here/stubs/AiVoice/AiVoice.vbproj" -nologo -v q >/dev/null || exit 1
    if ! (exec 3<>/dev/tcp/127.0.0.1/14350) 2>/dev/null; then
        nohup mono "$here/stubs/AiVoice/bin/Debug/net48/AiVoice.exe" --port 14350 >"$data/aivoice.log" 2>&1 &
        for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14350) 2>/dev/null && break; sleep 0.1; done
    fi
fi

exec mono "$here/src/bin/Debug/net48/GaldeLio.exe" "$@"
