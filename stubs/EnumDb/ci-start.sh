# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder): writes the settings of the
# "Ralvavan WebServices" stand-in (one engine per line: Engine|Prefix|Site|Connection), pointing at
# the SQL Server stand-in on 127.0.0.1,14330 and a VistaDB file under $CI_DATA/vista, and starts it
# on localhost:10123. Tests find the settings file through $ENUMDB_SETTINGS.
mkdir -p "$CI_DATA/vista"
export ENUMDB_SETTINGS="$CI_DATA/enumdb.settings"
cat > "$ENUMDB_SETTINGS" <<ENUMDB_EOF
# Engine|Prefix|Site|Connection
sql2000|pcsec|http://localhost:10130/|Persist Security Info=False;User ID=sa;Password=pcsec;database=PCSecretary;server=127.0.0.1,${SQLSERVER_PORT:-14330};Connect Timeout=30
sql2005|pcsec|http://localhost:10131/|Data Source=127.0.0.1,${SQLSERVER_PORT:-14330};Initial Catalog=PCSecretary;User ID=sa;Password=pcsec;Connect Timeout=30
vistadb|pcsec|http://localhost:10132/|Data Source=$CI_DATA/vista/pcsecretary.vdb3;Open Mode=NonexclusiveReadWrite
ENUMDB_EOF
mono stubs/EnumDb/bin/Debug/EnumDb.exe "$ENUMDB_SETTINGS" 10123 > "$CI_DATA/enumdb.log" 2>&1 &
echo $! >> "$CI_DATA/pids"
