# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder): starts the licence-server stand-in
# on 127.0.0.1:10129 (it refuses every activation); its request log is $CI_DATA/license-requests.log.
mono stubs/LicenseServer/bin/Debug/LicenseServer.exe 10129 "$CI_DATA/license-requests.log" > "$CI_DATA/license.log" 2>&1 &
echo $! >> "$CI_DATA/pids"
