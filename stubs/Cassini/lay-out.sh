#!/bin/sh
# Lays out what RegisterCasini.exe (016 with 004) and 013 look for under %ProgramFiles%, which is empty
# under Mono, so that "%ProgramFiles%\X" is "/X":
#   /UltiDev/Cassini Web Server for ASP.NET 2.0/UltiDevCassinWebServer2.exe  -> this stand-in's Cassini.exe
#   /UltiDev/Cassini Web Server for ASP.NET 2.0/RestartCassiniService.bat    a shell script (Process.Start runs
#       it under Mono as it is executable) that restarts the configuration service: Cassini.exe restart
#   /RALVAVAN/One Album Server/enumdb/web.config and App_data/, and admin/default.aspx in each of the
#       site roots WWWROOT (sql2000), WWWROOT_sql2005, WWWROOT_vistaDB. Existing files are kept.
# Usage (as root, after the build): sh stubs/Cassini/lay-out.sh
set -e
exe="$(cd "$(dirname "$0")" && pwd)/bin/Debug/Cassini.exe"
cassini="/UltiDev/Cassini Web Server for ASP.NET 2.0"
mkdir -p "$cassini"
ln -sf "$exe" "$cassini/UltiDevCassinWebServer2.exe"
cat > "$cassini/RestartCassiniService.bat" <<'BAT'
#!/bin/sh
# Stand-in for UltiDev's RestartCassiniService.bat (laid out by stubs/Cassini/lay-out.sh).
exec mono "$(dirname "$0")/UltiDevCassinWebServer2.exe" restart
BAT
chmod +x "$cassini/RestartCassiniService.bat"
server="/RALVAVAN/One Album Server"
mkdir -p "$server/enumdb/App_data"
[ -f "$server/enumdb/web.config" ] || echo '<?xml version="1.0"?><configuration></configuration>' > "$server/enumdb/web.config"
for site in WWWROOT WWWROOT_sql2005 WWWROOT_vistaDB; do
  mkdir -p "$server/$site/admin"
  [ -f "$server/$site/admin/default.aspx" ] || echo '<%@ Page Language="C#" %>' > "$server/$site/admin/default.aspx"
done
