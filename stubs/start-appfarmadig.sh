#!/usr/bin/env bash
# Demo start of AppFarmaDig: the SQL Server stand-in (port 1666, tables and demo data) and the
# marketplace API stand-in (port 8085), C:\MelnoTix\Config.ini naming the server, then the program
# from bin/. Data of the run stays in bin/demo; the stand-ins stop when the program ends.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
state=$root/bin/demo
mkdir -p "$state/C:/MelnoTix"
python3 "$root/stubs/sqlserver/server.py" 1666 "$state/db" \
  MCDados="$root/001_AppFarmaDig/db/MCDados.sql" MCDados="$root/stubs/sqlserver/demo_MCDados.sql" \
  Rallalin="$root/001_AppFarmaDig/db/Rallalin.sql" Rallalin="$root/stubs/sqlserver/demo_Rallalin.sql" &
sql=$!
python3 "$root/stubs/farmadigital-api/server.py" 8085 "$root/stubs/farmadigital-api/demo.json" "$state/produtos.json" &
api=$!
trap 'kill $sql $api' EXIT
# Under Mono, File.Exists sees the literal name "C:\MelnoTix\Config.ini" and StreamReader the
# mapped C:/MelnoTix/Config.ini: both are written, in the working folder.
printf '127.0.0.1,1666\r\n' > "$state/C:/MelnoTix/Config.ini"
cp "$state/C:/MelnoTix/Config.ini" "$state/C:\\MelnoTix\\Config.ini"
sleep 1
cd "$state"
MONO_IOMAP=all LANG=pt_BR.UTF-8 mono "$root/bin/AppFarmaDig.exe"
