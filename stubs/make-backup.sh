#!/usr/bin/env bash
# Makes a sample day's sales backup for the SQL Server stand-in:
#   make-backup.sh yyyyMMdd BACKUP_ROOT  ->  BACKUP_ROOT/yyyy/BKyyyyMMdd.zip
# holding bdpdv/BDPdvyyyyMMdd_Data.MDF (a SQLite file, from venta.sql) and bdpdv/BDPdvyyyyMMdd_Log.LDF.
set -euo pipefail
day=$1; root=$2
work=$(mktemp -d)
mkdir -p "$work/bdpdv" "$root/${day:0:4}"
sed "s/@FECHA/${day:0:4}-${day:4:2}-${day:6:2}/" "$(dirname "$0")/venta.sql" | sqlite3 "$work/bdpdv/BDPdv${day}_Data.MDF"
: > "$work/bdpdv/BDPdv${day}_Log.LDF"
rm -f "$root/${day:0:4}/BK$day.zip"
(cd "$work" && 7za a -tzip "$root/${day:0:4}/BK$day.zip" bdpdv >/dev/null)
rm -rf "$work"
echo "$root/${day:0:4}/BK$day.zip"
