#!/bin/sh
# Stand-in for the text-file ODBC driver, for development and tests only: loads every export
# file (*.TXT: comma separated, header row, fields may be quoted) of a folder into one SQLite
# file, one table per file named exactly as the file ("Real Property_DOCS.TXT"), all columns
# text. The program then reads it through ODBC with "Driver=SQLite3;Database=<sqlite file>".
# Usage: load.sh <folder> <sqlite file>
set -e
[ $# -eq 2 ] || { echo "usage: $0 <folder> <sqlite file>" >&2; exit 2; }
for f in "$1"/*.TXT "$1"/*.txt; do
    [ -f "$f" ] || continue
    table=$(basename "$f")
    quoted=$(printf '%s' "$table" | sed 's/"/""/g')
    sqlite3 "$2" "DROP TABLE IF EXISTS \"$quoted\";"
    sqlite3 "$2" ".import --csv '$f' '$table'"
done
