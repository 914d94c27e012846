# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder): starts the SQL Server stand-in on
# 127.0.0.1:14330 with its databases (SQLite <db>.mdf files and catalog.txt) in $CI_DATA/sql, holding the
# PCSecretary database made from schema/PCSecretary.sql as the README makes it.
export SQLSERVER_PORT=14330
export SQLSERVER_DATA="$CI_DATA/sql"
mono stubs/SqlServer/bin/Debug/SqlServer.exe exec "$SQLSERVER_DATA" PCSecretary schema/PCSecretary.sql >> "$CI_DATA/sqlserver.log" 2>&1
mono stubs/SqlServer/bin/Debug/SqlServer.exe "$SQLSERVER_PORT" "$SQLSERVER_DATA" >> "$CI_DATA/sqlserver.log" 2>&1 &
export SQLSERVER_PID=$!
echo $SQLSERVER_PID >> "$CI_DATA/pids"
