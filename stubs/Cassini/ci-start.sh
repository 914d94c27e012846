# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder): lays out the Cassini files and the
# RALVAVAN site folders under / (lay-out.sh) and starts the Cassini configuration service stand-in on
# localhost:7756. Its metabase (the registrations) is $CASSINI_METABASE, which the tests share.
export CASSINI_METABASE="$CI_DATA/cassini-metabase.xml"
sh stubs/Cassini/lay-out.sh
mono stubs/Cassini/bin/Debug/Cassini.exe > "$CI_DATA/cassini.log" 2>&1 &
echo $! >> "$CI_DATA/pids"
