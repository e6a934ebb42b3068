#!/bin/sh
# Sample databases for runs and tests, made with sqlite3 for the OleDb stand-in:
#   KS1ini.mdb  table KS1ini, the columns DORDARO_Load and JALNODOR_Colorization read
#   dks1main.mdb  tables dstandard (Lizenzkey) and STDFirmen (Name), holding no licence key
#   JALNODOR  the same tables with the db_dks1main_ prefixes, for the SQL Server form
# Usage: sample_db.sh FOLDER [THEME [USE_SQL_SERVER]]
set -e
dir=$(cd "$1" && pwd)
theme=${2:-JALNODOR Blue}
sql=${3:-0}
rm -f "$dir/KS1ini.mdb" "$dir/dks1main.mdb" "$dir/JALNODOR"
sqlite3 "$dir/KS1ini.mdb" <<SQL
CREATE TABLE KS1ini (ID INTEGER PRIMARY KEY, use_SQL_Server BOOLEAN, SQL_Server_Connection TEXT,
  JALNODOR_Server_Auth BOOLEAN, Datenverzeichnis TEXT, letzter_User TEXT, JALNODOR_Theme TEXT,
  JALNODOR_Theme_Backcolor TEXT, JALNODOR_Theme_Backcolor_Toolbar TEXT, JALNODOR_Theme_Backcolor_Control TEXT);
INSERT INTO KS1ini VALUES (1, $sql, 'Driver={SQL Server};Server=localhost;Database=JALNODOR;', 0, '$dir/',
  'Anwender', '$theme', '0', '0', '0');
SQL
for db in dks1main.mdb:"" JALNODOR:db_dks1main_; do
  sqlite3 "$dir/${db%%:*}" <<SQL
CREATE TABLE ${db#*:}dstandard (ID INTEGER PRIMARY KEY, Lizenzkey TEXT);
CREATE TABLE ${db#*:}STDFirmen (ID INTEGER PRIMARY KEY, Name TEXT);
INSERT INTO ${db#*:}dstandard VALUES (1, '');
INSERT INTO ${db#*:}STDFirmen VALUES (1, 'Musterkunde GmbH');
SQL
done
