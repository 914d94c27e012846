# Sourced by .ci/run (cwd = repo root, $CI_DATA = fresh data folder). Lays the ServiceTools stand-in
# out where 009_uninst2 finds the Windows tools under Mono, in one folder put on PATH:
# - "net" (a script running ServiceTools.exe net ...);
# - InstallUtil.exe: the code asks for "\Microsoft.NET\Framework\v2.0.50727\InstallUtil.exe"
#   (Environment.SystemDirectory is empty under Mono); Mono finds that name on PATH, turns its
#   backslashes round and runs <PATH folder>/Microsoft.NET/Framework/v2.0.50727/InstallUtil.exe;
# - for 009's own bin/Debug a link "Debug\" -> "Debug": the code starts both tools in the folder
#   "<exe folder>\", which Mono cannot enter.
# The services the tools act on are listed in $SERVICES_FILE (Name|State|Path lines).
ST_BIN="$CI_DATA/bin"
mkdir -p "$ST_BIN/Microsoft.NET/Framework/v2.0.50727"
cp "$ROOT/stubs/ServiceTools/bin/Debug/ServiceTools.exe" "$ST_BIN/Microsoft.NET/Framework/v2.0.50727/InstallUtil.exe"
ln -sfn "Microsoft.NET/Framework/v2.0.50727/InstallUtil.exe" "$ST_BIN/\\Microsoft.NET\\Framework\\v2.0.50727\\InstallUtil.exe"
printf '#!/bin/sh\nexec mono "%s" net "$@"\n' "$ROOT/stubs/ServiceTools/bin/Debug/ServiceTools.exe" > "$ST_BIN/net"
chmod +x "$ST_BIN/net" "$ST_BIN/Microsoft.NET/Framework/v2.0.50727/InstallUtil.exe"
[ -d "$ROOT/009_uninst2/src/bin/Debug" ] && ln -sfn Debug "$ROOT/009_uninst2/src/bin/Debug\\"
export PATH="$ST_BIN:$PATH"
export SERVICES_FILE="$CI_DATA/services"
