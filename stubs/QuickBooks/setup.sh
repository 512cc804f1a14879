#!/usr/bin/env bash
# Stand-in for the accounting package and its ODBC driver, not the real ones: registers Debian's
# SQLite ODBC driver (unixodbc, libsqliteodbc) under the driver name that
# src/SystemSettings/QuickBooksInterface.vb connects with, and, given a folder, creates there the
# SQLite file that driver opens (named as the whole connection string) from schema.sql.
# Usage: setup.sh [FOLDER]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
driver="QODBC Driver for QuickBooks"
connect='Driver={QODBC Driver for QuickBooks};DFQ=C:\Program Files\Intuit\QuickBooks Enterprise\Example Company QB Enterprise.QBW;OLE DB Services=-2;'
if ! odbcinst -q -d -n "$driver" >/dev/null 2>&1; then
  printf '[%s]\nDescription=SQLite3 ODBC driver standing in for the accounting package\nDriver=libsqlite3odbc.so\nSetup=libsqlite3odbc.so\n' "$driver" > /tmp/velvetra-odbc-driver.ini
  odbcinst -i -d -f /tmp/velvetra-odbc-driver.ini >/dev/null
fi
if [ $# -gt 0 ]; then
  rm -f "$1/$connect"
  sqlite3 "$1/$connect" < "$here/schema.sql"
fi
