# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder): starts the SQL Server stand-in on
# 127.0.0.1:14330 with its databases (SQLite <db>.mdf files and catalog.txt) in $CI_DATA/sql.
export SQLSERVER_PORT=14330
export SQLSERVER_DATA="$CI_DATA/sql"
mono stubs/SqlServer/bin/Debug/SqlServer.exe "$SQLSERVER_PORT" "$SQLSERVER_DATA" > "$CI_DATA/sqlserver.log" 2>&1 &
echo $! >> "$CI_DATA/pids"
